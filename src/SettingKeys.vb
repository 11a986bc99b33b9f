''' <summary>
''' Names of the application's settings; SettingDefaults.Values holds one name/default row for each
''' of these names, in a Shared array that is writable rather than read-only.
''' </summary>
Public Class SettingKeys
    Public Sub New()
    End Sub
    Public Const PortNumber As String = "PortNumber"
    Public Const HostName As String = "HostName"
    Public Const CryptPassphrase As String = "Passphrase"
    Public Const Sleepsetting As String = "Sleepsetting"
    Public Const Employee As String = "Employee"
    Public Const MaxTable As String = "MaxTable"
End Class

Public Class SettingDefaults
    Public Sub New()
    End Sub
    Public Shared Values As String(,) = New String(5, 1) {
        {"PortNumber", "10200"},
        {"HostName", ""},
        {"Sleepsetting", "2000"},
        {"Employee", "Jane Doe"},
        {"MaxTable", "20"},
        {"Passphrase", "YOUR-PASSPHRASE-HERE"}
    }
End Class
