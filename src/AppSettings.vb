''' <summary>
''' The user settings of the viewer, stored by System.Configuration in the user's user.config.
''' Sizes of 0 and positions of -1 are the first-start values, which the windows leave unapplied.
''' </summary>
Public NotInheritable Class AppSettings
    Inherits System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' Synchronized wraps the single shared instance so that reads and writes of its settings are
    ''' locked, which lets code on several threads use Default. A separately built AppSettings still
    ''' loads the same saved user.config, as the tests rely on.
    ''' </summary>
    Public Shared ReadOnly Property [Default] As AppSettings = CType(Synchronized(New AppSettings()), AppSettings)

    ''' <summary>
    ''' Each property reads and writes the base class indexer under its own property name. The
    ''' indexer returns Object, hence the CType. A key that differs from the property name would
    ''' fail at run time, because the base class has no setting by that name.
    ''' </summary>
    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
    Public Property Theme As String
        Get
            Return CType(Me("Theme"), String)
        End Get
        Set(value As String)
            Me("Theme") = value
        End Set
    End Property

    ''' <summary>
    ''' The string settings start out empty, so code that reads SelectedXslSheet, LastFile or the
    ''' folder settings has to treat an empty value as nothing chosen yet.
    ''' </summary>
    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
    Public Property SelectedXslSheet As String
        Get
            Return CType(Me("SelectedXslSheet"), String)
        End Get
        Set(value As String)
            Me("SelectedXslSheet") = value
        End Set
    End Property

    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
    Public Property LastFile As String
        Get
            Return CType(Me("LastFile"), String)
        End Get
        Set(value As String)
            Me("LastFile") = value
        End Set
    End Property

    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
    Public Property LastOpenFolder As String
        Get
            Return CType(Me("LastOpenFolder"), String)
        End Get
        Set(value As String)
            Me("LastOpenFolder") = value
        End Set
    End Property

    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("")>
    Public Property LastSaveFolder As String
        Get
            Return CType(Me("LastSaveFolder"), String)
        End Get
        Set(value As String)
            Me("LastSaveFolder") = value
        End Set
    End Property

    ''' <summary>
    ''' Window bounds are stored as Double to match WPF window coordinates. The DefaultSettingValue
    ''' text is converted to Double on first read, and Save writes the values back to user.config as
    ''' text.
    ''' </summary>
    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("-1")>
    Public Property WindowLeft As Double
        Get
            Return CType(Me("WindowLeft"), Double)
        End Get
        Set(value As Double)
            Me("WindowLeft") = value
        End Set
    End Property

    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("-1")>
    Public Property WindowTop As Double
        Get
            Return CType(Me("WindowTop"), Double)
        End Get
        Set(value As Double)
            Me("WindowTop") = value
        End Set
    End Property

    ''' <summary>
    ''' A width or height of 0 can never be a real saved size, so it serves as the marker for bounds
    ''' that have never been saved.
    ''' </summary>
    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("0")>
    Public Property WindowWidth As Double
        Get
            Return CType(Me("WindowWidth"), Double)
        End Get
        Set(value As Double)
            Me("WindowWidth") = value
        End Set
    End Property

    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("0")>
    Public Property WindowHeight As Double
        Get
            Return CType(Me("WindowHeight"), Double)
        End Get
        Set(value As Double)
            Me("WindowHeight") = value
        End Set
    End Property

    ''' <summary>
    ''' The batch window keeps its own four bounds with the same -1 and 0 starting values, so each
    ''' window restores its position and size independently of the other.
    ''' </summary>
    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("-1")>
    Public Property BatchWindowLeft As Double
        Get
            Return CType(Me("BatchWindowLeft"), Double)
        End Get
        Set(value As Double)
            Me("BatchWindowLeft") = value
        End Set
    End Property

    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("-1")>
    Public Property BatchWindowTop As Double
        Get
            Return CType(Me("BatchWindowTop"), Double)
        End Get
        Set(value As Double)
            Me("BatchWindowTop") = value
        End Set
    End Property

    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("0")>
    Public Property BatchWindowWidth As Double
        Get
            Return CType(Me("BatchWindowWidth"), Double)
        End Get
        Set(value As Double)
            Me("BatchWindowWidth") = value
        End Set
    End Property

    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("0")>
    Public Property BatchWindowHeight As Double
        Get
            Return CType(Me("BatchWindowHeight"), Double)
        End Get
        Set(value As Double)
            Me("BatchWindowHeight") = value
        End Set
    End Property

    ''' <summary>
    ''' The Boolean flags are parsed from the text "False", so both start off until the user changes
    ''' them and Save is called.
    ''' </summary>
    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
    Public Property BatchExportHtml As Boolean
        Get
            Return CType(Me("BatchExportHtml"), Boolean)
        End Get
        Set(value As Boolean)
            Me("BatchExportHtml") = value
        End Set
    End Property

    <System.Configuration.UserScopedSetting(), System.Configuration.DefaultSettingValue("False")>
    Public Property DontShowTutorial As Boolean
        Get
            Return CType(Me("DontShowTutorial"), Boolean)
        End Get
        Set(value As Boolean)
            Me("DontShowTutorial") = value
        End Set
    End Property
End Class
