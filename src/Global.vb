''' <summary>
''' Values that the form and the connection share: the settings, the server's address, the
''' connected employee, the flag that stops the reader thread, and the end mark of each message.
''' </summary>
Public Module [Global]
    Public Settings As New Settings()
    Public PORT_NUM As Integer
    Public HOSTNAME As String
    Public EMPLOYEENAME As String
    Public LeaveBuilding As Boolean
    Public Const Terminator As String = "<data_end>"
End Module
