Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The program's own settings: the address of the invoicing web service, which the service
    ''' replaces with its "Servicio" setting before each call.
    ''' </summary>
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
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8095/Service1.svc")>
        Public ReadOnly Property WinServiceERP_CFDIService_Service1() As String
            Get
                Return CType(Me("WinServiceERP_CFDIService_Service1"), String)
            End Get
        End Property
    End Class
End Namespace
