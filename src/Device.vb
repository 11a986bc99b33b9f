' Sets the BatteryTimeout value under the current user's backlight control-panel key to 900,
' silently ignoring any failure, including a missing key.
Imports OpenNETCF.Win32

Public Class Device
    Private backlightKey As RegistryKey
    Private keyName As String = "ControlPanel\Backlight"

    Public Sub New()
    End Sub

    Public Sub SetBatteryTimeOut()
        Try
            backlightKey = OpenNETCF.Win32.Registry.CurrentUser.OpenSubKey(keyName, True)
            backlightKey.SetValue("BatteryTimeout", 900)
            backlightKey.Close()
        Catch ex As Exception

        End Try
    End Sub


End Class
