' Stand-in for Microsoft.WindowsCE.Forms' InputPanel, the soft keyboard panel of the Windows CE
' device, which no package registry serves. Enabled only holds whether the panel is raised.
Namespace Microsoft.WindowsCE.Forms
    Public Class InputPanel
        Public Property Enabled As Boolean
    End Class
End Namespace
