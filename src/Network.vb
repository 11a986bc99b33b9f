Public Class Network
    Private Sub New()
    End Sub

    ''' <summary>True when the bytes received so far end with Terminator: one whole message.</summary>
    Public Shared Function CheckForTerminator(ByVal data As Byte()) As Boolean
        Return System.Text.Encoding.ASCII.GetString(data).EndsWith(Terminator, StringComparison.Ordinal)
    End Function
End Class
