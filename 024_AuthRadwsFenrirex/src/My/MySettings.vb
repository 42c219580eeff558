Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The proxy's setting: the address of the web service API, 020 as tools/web.sh serves it on
    ''' this machine. A program's config file may set another (applicationSettings,
    ''' AuthRad.wsFenrirex.My.MySettings).
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "15.1.0.0")>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8080/Services/WSAPI.asmx")>
        Public ReadOnly Property AuthRad_com_dratanordemo_dc_WSAPI() As String
            Get
                Return CType(Me("AuthRad_com_dratanordemo_dc_WSAPI"), String)
            End Get
        End Property
    End Class
End Namespace
