' Reads string and integer values from the Windows CE registry through coredll.dll. GetString and
' GetInt both call GetValue, which opens the key, asks RegQueryValueEx once for the value's size
' and again for its bytes, then closes the key. Both public methods decode those bytes and return
' an empty string or 0 when the value is missing or anything throws, so callers can't tell a
' missing value from a stored empty or zero one.
Imports System.Runtime.InteropServices
Imports System.Text


' ===============================================================================
' Registry Interop Class
' 
' Description:
'       Work with values stored within the registry on a Windows CE device.
'       Only supports reading values.
' ===============================================================================
Public Class Registry

    Private Sub New()
    End Sub

    Public Class WinApi
        <DllImport("coredll.dll", EntryPoint:="RegOpenKeyEx")> _
        Public Shared Function RegOpenKeyEx(ByVal hKey As Integer, _
                                             ByVal lpSubKey As String, _
                                             ByVal ulOptions As Integer, _
                                             ByVal samDesired As Integer, _
                                             ByRef phkResult As Integer) As Integer
        End Function

        <DllImport("coredll.dll", EntryPoint:="RegCloseKey")> _
        Public Shared Function RegCloseKey(ByVal hKey As Integer) As Integer
        End Function

        <DllImport("coredll.dll", EntryPoint:="RegQueryValueEx")> _
         Public Shared Function RegQueryValueEx(ByVal hKey As Integer, _
                                                ByVal lpValueName As String, _
                                                ByVal lpReserved As Integer, _
                                                ByRef lpType As Integer, _
                                                ByVal lpData As Byte(), _
                                                ByRef lpcbData As Integer) As Integer
        End Function
    End Class

    ''' <summary>
    ''' These are the predefined root handles, passed straight to RegOpenKeyEx as its hKey argument.
    ''' </summary>
    Public Enum RootKey As Integer
        ClassesRoot = &H80000000
        CurrentUser = &H80000001
        LocalMachine = &H80000002
        Users = &H80000003
    End Enum

#Region "Public Operations"
    ' -------------------------------------------------------------------------------
    ' Retrieves the request string value from the windows registry.
    ' -------------------------------------------------------------------------------
    Public Shared Function GetString(ByVal rootKey As RootKey, _
                                      ByVal keyName As String, _
                                      ByVal valueName As String) As String
        Dim value As String = ""
        Dim byteValue As Byte() = Nothing

        Try
            byteValue = GetValue(rootKey, keyName, valueName)
            If byteValue IsNot Nothing Then
                ' String values are UTF-16 with a terminating null, so "ab" arrives as six bytes
                ' and TrimEnd strips the trailing null character that decoding leaves.
                value = Encoding.Unicode.GetString(byteValue, 0, byteValue.Length).TrimEnd(ControlChars.NullChar)
            End If
        Catch
        End Try

        Return value
    End Function

    ' -------------------------------------------------------------------------------
    ' Retrieves the request numerical value from the windows registry.
    ' -------------------------------------------------------------------------------
    Public Shared Function GetInt(ByVal rootKey As RootKey, _
                                   ByVal keyName As String, _
                                   ByVal valueName As String) As Integer
        Dim value As Integer = 0
        Dim byteValue As Byte() = Nothing

        Try
            byteValue = GetValue(rootKey, keyName, valueName)
            If byteValue IsNot Nothing Then
                ' Reads the first four bytes as a little-endian integer without checking the value
                ' type; fewer than four bytes makes ToInt32 throw, which the Catch turns into 0.
                value = BitConverter.ToInt32(byteValue, 0)
            End If
        Catch
        End Try

        Return value
    End Function
#End Region

#Region "Private Operations"
    ' -------------------------------------------------------------------------------
    ' Retrieves the raw binary data from the windows registry at the key specified.
    ' -------------------------------------------------------------------------------
    Private Shared Function GetValue(ByVal rootKey As RootKey, _
                                      ByVal keyName As String, _
                                      ByVal valueName As String) As Byte()

        Dim valueData As Byte() = Nothing
        Dim valueType As Integer = 0

        Dim hKey As Integer = 0
        Dim datalen As Integer
        Dim status As Integer

        Try
            ' On failure status is non-zero and hKey stays 0, so nothing is queried and the
            ' Finally block skips closing.
            status = WinApi.RegOpenKeyEx(rootKey, keyName, 0, 0, hKey)

            If status = 0 Then
                datalen = 0
                ' This call passes no buffer and only learns the size; its return code is ignored,
                ' and a size of 0 means Nothing is returned.
                WinApi.RegQueryValueEx(hKey, valueName, 0, valueType, Nothing, datalen)

                ' Allocate return buffer and query the value.
                If datalen <> 0 Then
                    valueData = New Byte(datalen - 1) {}
                    ' The second call fills the buffer sized by the first.
                    WinApi.RegQueryValueEx(hKey, valueName, 0, valueType, valueData, datalen)
                End If
            End If
        Finally
            If hKey <> 0 Then
                WinApi.RegCloseKey(hKey)
            End If
        End Try

        Return valueData
    End Function
#End Region
End Class
