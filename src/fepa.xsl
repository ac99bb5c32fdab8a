<?xml version="1.0" encoding="UTF-8"?>
<!-- fepa.xsl: an Italian electronic invoice (FatturaPA 1.2) as HTML, the header in a bordered box above the documents. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="UTF-8"/>

  <xsl:template match="/">
    <html>
      <head><meta charset="utf-8"/><title>Fattura elettronica</title></head>
      <body>
        <xsl:for-each select="*[local-name()='FatturaElettronica']">
          <div style="border: 1px solid #888; padding: 6px;">
            <xsl:apply-templates select="FatturaElettronicaHeader/DatiTrasmissione"/>
            <xsl:apply-templates select="FatturaElettronicaHeader/CedentePrestatore"/>
            <xsl:apply-templates select="FatturaElettronicaHeader/CessionarioCommittente"/>
          </div>
          <xsl:for-each select="FatturaElettronicaBody">
            <xsl:apply-templates select="DatiGenerali/DatiGeneraliDocumento"/>
            <xsl:apply-templates select="DatiPagamento"/>
            <xsl:apply-templates select="DatiBeniServizi"/>
          </xsl:for-each>
        </xsl:for-each>
      </body>
    </html>
  </xsl:template>

  <xsl:template match="DatiTrasmissione">
    <h3>Dati trasmissione</h3>
    <p>Trasmittente <xsl:value-of select="concat(IdTrasmittente/IdPaese, IdTrasmittente/IdCodice)"/>,
      progressivo <xsl:value-of select="ProgressivoInvio"/>, formato <xsl:value-of select="FormatoTrasmissione"/>,
      codice destinatario <xsl:value-of select="CodiceDestinatario"/>
      <xsl:if test="PECDestinatario">, PEC <xsl:value-of select="PECDestinatario"/></xsl:if></p>
  </xsl:template>

  <xsl:template name="party">
    <xsl:param name="title"/>
    <h3><xsl:value-of select="$title"/></h3>
    <p>
      <b><xsl:choose>
        <xsl:when test="DatiAnagrafici/Anagrafica/Denominazione"><xsl:value-of select="DatiAnagrafici/Anagrafica/Denominazione"/></xsl:when>
        <xsl:otherwise><xsl:value-of select="concat(DatiAnagrafici/Anagrafica/Nome, ' ', DatiAnagrafici/Anagrafica/Cognome)"/></xsl:otherwise>
      </xsl:choose></b><br/>
      <xsl:if test="DatiAnagrafici/IdFiscaleIVA">Partita IVA <xsl:value-of select="concat(DatiAnagrafici/IdFiscaleIVA/IdPaese, DatiAnagrafici/IdFiscaleIVA/IdCodice)"/><br/></xsl:if>
      <xsl:if test="DatiAnagrafici/CodiceFiscale">Codice fiscale <xsl:value-of select="DatiAnagrafici/CodiceFiscale"/><br/></xsl:if>
      <xsl:value-of select="concat(Sede/Indirizzo, ', ', Sede/CAP, ' ', Sede/Comune, ' ', Sede/Provincia, ' ', Sede/Nazione)"/>
    </p>
  </xsl:template>

  <xsl:template match="CedentePrestatore">
    <xsl:call-template name="party"><xsl:with-param name="title">Cedente / prestatore</xsl:with-param></xsl:call-template>
  </xsl:template>

  <xsl:template match="CessionarioCommittente">
    <xsl:call-template name="party"><xsl:with-param name="title">Cessionario / committente</xsl:with-param></xsl:call-template>
  </xsl:template>

  <xsl:template match="DatiGeneraliDocumento">
    <h2>Documento <xsl:value-of select="TipoDocumento"/> n. <xsl:value-of select="Numero"/> del <xsl:value-of select="Data"/></h2>
    <p>Totale documento: <b><xsl:value-of select="ImportoTotaleDocumento"/></b><xsl:text> </xsl:text><xsl:value-of select="Divisa"/></p>
  </xsl:template>

  <xsl:template match="DatiBeniServizi">
    <h3>Dettaglio linee</h3>
    <table border="1">
      <tr><th>N.</th><th>Descrizione</th><th>Quantità</th><th>Prezzo unitario</th><th>Prezzo totale</th><th>IVA %</th></tr>
      <xsl:for-each select="DettaglioLinee">
        <tr>
          <td><xsl:value-of select="NumeroLinea"/></td>
          <td><xsl:value-of select="Descrizione"/></td>
          <td><xsl:value-of select="Quantita"/></td>
          <td><xsl:value-of select="PrezzoUnitario"/></td>
          <td><xsl:value-of select="PrezzoTotale"/></td>
          <td><xsl:value-of select="AliquotaIVA"/></td>
        </tr>
      </xsl:for-each>
    </table>
    <h3>Riepilogo IVA</h3>
    <table border="1">
      <tr><th>IVA %</th><th>Natura</th><th>Imponibile</th><th>Imposta</th><th>Esigibilità</th></tr>
      <xsl:for-each select="DatiRiepilogo">
        <tr>
          <td><xsl:value-of select="AliquotaIVA"/></td>
          <td><xsl:value-of select="Natura"/></td>
          <td><xsl:value-of select="ImponibileImporto"/></td>
          <td><xsl:value-of select="Imposta"/></td>
          <td><xsl:value-of select="EsigibilitaIVA"/></td>
        </tr>
      </xsl:for-each>
    </table>
  </xsl:template>

  <xsl:template match="DatiPagamento">
    <h3>Pagamento (<xsl:value-of select="CondizioniPagamento"/>)</h3>
    <table border="1">
      <tr><th>Modalità</th><th>Scadenza</th><th>Importo</th><th>IBAN</th></tr>
      <xsl:for-each select="DettaglioPagamento">
        <tr>
          <td><xsl:value-of select="ModalitaPagamento"/></td>
          <td><xsl:value-of select="DataScadenzaPagamento"/></td>
          <td><xsl:value-of select="ImportoPagamento"/></td>
          <td><xsl:value-of select="IBAN"/></td>
        </tr>
      </xsl:for-each>
    </table>
  </xsl:template>
</xsl:stylesheet>
