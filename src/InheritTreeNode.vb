''' <summary>
''' A TreeNode carrying two extra values, the notitie string and the ItemNode flag, held in plain
''' get/set properties with no checks or side effects.
''' </summary>
Public Class InheritTreeNode
    Inherits TreeNode
    Private _notitie As String
    Private _ItemNode As Boolean

    Public Sub New()
    End Sub

    Property notitie() As String
        Get
            Return _notitie
        End Get
        Set(ByVal value As String)
            _notitie = value
        End Set
    End Property

    Public Property ItemNode() As Boolean
        Get
            Return _ItemNode
        End Get
        Set(ByVal value As Boolean)
            _ItemNode = value
        End Set
    End Property
End Class
