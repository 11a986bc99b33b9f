' Stand-in for the parts of OpenNETCF's Smart Device Framework that DigiWaiterPDA calls (the
' device's registry, MD5 and battery classes), which no package registry serves. The registry is
' handed on to Microsoft.Win32.Registry (Mono keeps it in files), MD5 to the framework's MD5, and
' the battery level is read from Linux's power-supply capacity file, or from the file that the
' environment variable DIGIWAITER_BATTERY_FILE names.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms

Namespace OpenNETCF.Win32
    Public Class Registry
        Public Shared ReadOnly CurrentUser As New RegistryKey(Microsoft.Win32.Registry.CurrentUser)
    End Class

    Public Class RegistryKey
        Private ReadOnly _key As Microsoft.Win32.RegistryKey

        Friend Sub New(ByVal key As Microsoft.Win32.RegistryKey)
            _key = key
        End Sub

        ' The device has the keys that the program opens; here a missing one is made. A name with
        ' an empty part (two separators in a row) names no key: Nothing, as on the device.
        Public Function OpenSubKey(ByVal name As String, ByVal writable As Boolean) As RegistryKey
            If name.Contains("\\") Then Return Nothing
            Return New RegistryKey(_key.CreateSubKey(name, writable))
        End Function

        Public Sub SetValue(ByVal name As String, ByVal value As Object)
            _key.SetValue(name, value)
        End Sub

        Public Sub Close()
            _key.Close()
        End Sub
    End Class
End Namespace

Namespace OpenNETCF.Security.Cryptography
    Public Class MD5CryptoServiceProvider
        Public Function ComputeHash(ByVal buffer As Byte()) As Byte()
            Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                Return md5.ComputeHash(buffer)
            End Using
        End Function
    End Class
End Namespace

Namespace OpenNETCF.Windows.Forms
    Friend Module Battery
        ' The level in percent, or -1 when no battery can be read.
        Function Level() As Integer
            Dim path As String = Environment.GetEnvironmentVariable("DIGIWAITER_BATTERY_FILE")
            If String.IsNullOrEmpty(path) Then path = "/sys/class/power_supply/BAT0/capacity"
            Try
                Return Integer.Parse(File.ReadAllText(path).Trim())
            Catch
                Return -1
            End Try
        End Function
    End Module

    ' Raises PrimaryBatteryLifeNotification when the level falls below PrimaryBatteryLifeTrigger.
    Public Class BatteryMonitor
        Inherits Component
        Private WithEvents _timer As New Timer With {.Interval = 1000}
        Private _lastLevel As Integer = Integer.MaxValue

        Public Property PrimaryBatteryLifeTrigger As Integer
        Public Event PrimaryBatteryLifeNotification As EventHandler

        Public Property Enabled As Boolean
            Get
                Return _timer.Enabled
            End Get
            Set(ByVal value As Boolean)
                _timer.Enabled = value
            End Set
        End Property

        Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
            Dim current As Integer = Level()
            If current < 0 Then Return
            Dim fell As Boolean = current < PrimaryBatteryLifeTrigger AndAlso _lastLevel >= PrimaryBatteryLifeTrigger
            _lastLevel = current
            If fell Then RaiseEvent PrimaryBatteryLifeNotification(Me, EventArgs.Empty)
        End Sub
    End Class

    ' Shows the battery level in percent.
    Public Class BatteryLife
        Inherits Label
        Private WithEvents _timer As New Timer With {.Interval = 1000, .Enabled = True}

        Public Sub New()
            ShowLevel(Me, EventArgs.Empty)
        End Sub

        Private Sub ShowLevel(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
            Dim current As Integer = Level()
            Text = If(current < 0, "-", current & "%")
        End Sub
    End Class
End Namespace
