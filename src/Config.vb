' Holds settings that the whole program shares, each kept in a private module-level field and read
' or written through a matching property, so every caller sees the same selected path,
' automatic-insert flag, first argument, debug level, single-choice flag and run-once flag and
' path. The module only stores these values in memory and does no checking or loading.
Imports System.IO

Module Config

    Private vintDebugLevel As Integer
    Private vblnRunOnce As Boolean
    Private vstrRunOnce As String
    Private singlechoosed As Boolean = False
    Private SD As Integer
    Private INCAUTO As Integer
    Private strPathSelezionato As String
    ''' <summary>
    ''' Starts as Nothing, so settaArgomento1 returns Nothing until a value is assigned.
    ''' </summary>
    Private vStringArgomento1 As String = Nothing

    ''' <summary>
    ''' Path selezionato
    ''' </summary>
    Public Property PathSelezionato As String
        Get
            Return strPathSelezionato
        End Get
        Set(value As String)
            strPathSelezionato = value
        End Set
    End Property

    ''' <summary>
    ''' Inserimento automatico nel DB attivo/disattivo
    ''' </summary>
    Public Property inserimentoautomatico
        Get
            Return INCAUTO
        End Get
        Set(value)
            ' The property has no declared type, so it takes and returns Object. The assigned
            ' value is converted to Integer for the backing field, so reads give a boxed Integer,
            ' and a value that cannot be converted throws an exception.
            INCAUTO = value
        End Set
    End Property

    ''' <summary>
    ''' Parametro di settaggio Argomento1
    ''' </summary>
    Public Property settaArgomento1 As String
        Get
            Return vStringArgomento1
        End Get
        Set(value As String)
            vStringArgomento1 = value
        End Set
    End Property

    ''' <summary>
    ''' Debug della sorgente
    ''' </summary>
    Public Property DebugLevel() As Integer
        Get
            Return vintDebugLevel
        End Get
        Set(ByVal Value As Integer)
            vintDebugLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' ChoosedSingle
    ''' </summary>
    Public Property ChoosedSingle() As Boolean
        Get
            Return singlechoosed
        End Get
        Set(ByVal Value As Boolean)
            singlechoosed = Value
        End Set
    End Property

    ''' <summary>
    ''' Run Once alla sorgente
    ''' </summary>
    Public Property RunOnce() As Boolean
        Get
            Return vblnRunOnce
        End Get
        Set(ByVal Value As Boolean)
            vblnRunOnce = Value
        End Set
    End Property

    ''' <summary>
    ''' Run Once path
    ''' </summary>
    Public Property RunOncePath As String
        Get
            Return vstrRunOnce
        End Get
        Set(ByVal Value As String)
            vstrRunOnce = Value
        End Set
    End Property
End Module
