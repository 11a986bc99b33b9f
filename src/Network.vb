Public Class Network
    Private Sub New()
    End Sub

    ''' <summary>True when the bytes received so far end with Terminator: one whole message.</summary>
    Public Shared Function CheckForTerminator(ByVal data As Byte()) As Boolean
        Dim ending As Byte() = System.Text.Encoding.ASCII.GetBytes(Terminator)
        If data.Length < ending.Length Then Return False
        For index As Integer = 0 To ending.Length - 1
            If data(data.Length - ending.Length + index) <> ending(index) Then Return False
        Next
        Return True
    End Function
End Class
