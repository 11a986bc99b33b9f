Imports System.IO

Public Class JobTests
    <Fact>
    Public Sub StartConnectsAndFillsTheMenu()
        Using server As New Server(), program As New Program(server.Port)
            program.WaitForStatus("localhost is ready for: Jane Doe")
            Dim menu As TreeNode = program.Form.treeMenu.Nodes(0)
            Assert.Equal({"Drinks", "Starters", "Main courses", "Desserts"}, menu.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal({"Cola", "Coffee"}, menu.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal({"1", "2", "3", "4"}, menu.Nodes(0).Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal("localhost", program.Form.txtHostName.Text)
            Assert.Equal(server.Port.ToString(), program.Form.txtPortNum.Text)
            Assert.Equal("20", program.Form.txtMaxTable.Text)
            Assert.True(program.Form.tmrEierwekker.Enabled)
            Assert.NotNull(program.Form.picTitle.Image)
        End Using
    End Sub
End Class
