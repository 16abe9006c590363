Namespace My

    ''' <summary>
    ''' The user's licence settings: the standalone or network mode and licence server kept by
    ''' MLicenseCheck.oUtility, and the fulfilment id of the licence last borrowed.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property LockIsStandAlone() As Boolean
            Get
                Return CType(Me("LockIsStandAlone"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("LockIsStandAlone") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LockComputerName() As String
            Get
                Return CType(Me("LockComputerName"), String)
            End Get
            Set(ByVal value As String)
                Me("LockComputerName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property LockServerPort() As String
            Get
                Return CType(Me("LockServerPort"), String)
            End Get
            Set(ByVal value As String)
                Me("LockServerPort") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property FullfillmentID() As String
            Get
                Return CType(Me("FullfillmentID"), String)
            End Get
            Set(ByVal value As String)
                Me("FullfillmentID") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.CalreLia.My.MySettings
            Get
                Return Global.CalreLia.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
