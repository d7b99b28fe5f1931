Imports System.Configuration

Namespace My
    ' The program's own settings (Settings.settings).
    Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        Friend Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings), MySettings)

        ' When the user registered with the QuiqPay payment service.
        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property QUIQ_PAY_REG_DATE As String
            Get
                Return CStr(Me("QUIQ_PAY_REG_DATE"))
            End Get
            Set(value As String)
                Me("QUIQ_PAY_REG_DATE") = value
            End Set
        End Property
    End Class

    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
