Imports OpenNETCF.Win32

Public Class Device
    Private regVersion As RegistryKey
    Private keyName As String = "ControlPanel\Backlight"

    Public Sub New()
    End Sub

    Public Sub SetBatteryTimeOut()
        Try
            regVersion = OpenNETCF.Win32.Registry.CurrentUser.OpenSubKey(keyName, True)
            regVersion.SetValue("BatteryTimeout", 900)
            regVersion.Close()
        Catch ex As Exception

        End Try
    End Sub


End Class
