' Stand-in for TheArtOfDev.HtmlRenderer.WPF.HtmlPanel (the HtmlRenderer.WPF package is not served
' here). It is a plain WPF control that keeps the HTML text it is given; it does no HTML layout.

Public Class HtmlPanel
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' The HTML document to show. The stand-in only stores it.
    ''' </summary>
    Public Property Text As String
End Class
