Partial Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Dim TreeNode1 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MainForm))
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuRegister = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.mnuLopendeOrders = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.mnuNew = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.mnuConnect = New System.Windows.Forms.MenuItem
        Me.mnuPrint = New System.Windows.Forms.MenuItem
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.tabMenu = New System.Windows.Forms.TabPage
        Me.treeMenu = New System.Windows.Forms.TreeView
        Me.ContextMenu1 = New System.Windows.Forms.ContextMenu
        Me.mnuMemo = New System.Windows.Forms.MenuItem
        Me.picTitle = New System.Windows.Forms.PictureBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.lbltable = New System.Windows.Forms.Label
        Me.TrackBar1 = New System.Windows.Forms.TrackBar
        Me.tabSettings = New System.Windows.Forms.TabPage
        Me.Label9 = New System.Windows.Forms.Label
        Me.BatteryLife1 = New OpenNETCF.Windows.Forms.BatteryLife
        Me.btnSaveSettings = New System.Windows.Forms.Button
        Me.lblversion = New System.Windows.Forms.Label
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.txtHostName = New System.Windows.Forms.TextBox
        Me.txtPortNum = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtMaxTable = New System.Windows.Forms.TextBox
        Me.label1 = New System.Windows.Forms.Label
        Me.tabEmployees = New System.Windows.Forms.TabPage
        Me.Label8 = New System.Windows.Forms.Label
        Me.lblTitle = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.btnSave = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.lbEmployee = New System.Windows.Forms.ListBox
        Me.tabInfo = New System.Windows.Forms.TabPage
        Me.txtKey = New System.Windows.Forms.TextBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.txtProdID = New System.Windows.Forms.TextBox
        Me.txtEmail = New System.Windows.Forms.TextBox
        Me.txtName = New System.Windows.Forms.TextBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.btnActivate = New System.Windows.Forms.Button
        Me.Label10 = New System.Windows.Forms.Label
        Me.tabChat = New System.Windows.Forms.TabPage
        Me.lstStatus = New System.Windows.Forms.ListBox
        Me.btnBroadCast = New System.Windows.Forms.Button
        Me.txtBroadCast = New System.Windows.Forms.TextBox
        Me.tabOrders = New System.Windows.Forms.TabPage
        Me.dgTableOrders = New System.Windows.Forms.DataGrid
        Me.Label6 = New System.Windows.Forms.Label
        Me.imgList = New System.Windows.Forms.ImageList
        Me.ToolBar1 = New System.Windows.Forms.ToolBar
        Me.ToolBarButton3 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton4 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton5 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton6 = New System.Windows.Forms.ToolBarButton
        Me.tbOrder = New System.Windows.Forms.ToolBarButton
        Me.imgListDiv = New System.Windows.Forms.ImageList
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel
        Me.lblStatus = New System.Windows.Forms.Label
        Me.BatteryMonitor1 = New OpenNETCF.Windows.Forms.BatteryMonitor
        Me.tmrEierwekker = New System.Windows.Forms.Timer
        Me.MainMenu1.MenuItems.Add(Me.MenuItem1)
        Me.MainMenu1.MenuItems.Add(Me.mnuPrint)
        Me.MenuItem1.MenuItems.Add(Me.mnuRegister)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem5)
        Me.MenuItem1.MenuItems.Add(Me.mnuLopendeOrders)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem4)
        Me.MenuItem1.MenuItems.Add(Me.mnuNew)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem2)
        Me.MenuItem1.MenuItems.Add(Me.mnuExit)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem3)
        Me.MenuItem1.MenuItems.Add(Me.mnuConnect)
        Me.MenuItem1.Text = "Menu"
        Me.mnuRegister.Text = "Register"
        Me.MenuItem5.Text = "-"
        Me.mnuLopendeOrders.Text = "Outstanding orders"
        Me.MenuItem4.Text = "-"
        Me.mnuNew.Text = "New"
        Me.MenuItem2.Text = "-"
        Me.mnuExit.Text = "Exit"
        Me.MenuItem3.Text = "-"
        Me.mnuConnect.Text = "Connect"
        Me.mnuPrint.Text = "Print"
        Me.TabControl1.Controls.Add(Me.tabMenu)
        Me.TabControl1.Controls.Add(Me.tabSettings)
        Me.TabControl1.Controls.Add(Me.tabEmployees)
        Me.TabControl1.Controls.Add(Me.tabInfo)
        Me.TabControl1.Controls.Add(Me.tabChat)
        Me.TabControl1.Controls.Add(Me.tabOrders)
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(240, 272)
        Me.tabMenu.Controls.Add(Me.treeMenu)
        Me.tabMenu.Controls.Add(Me.picTitle)
        Me.tabMenu.Controls.Add(Me.Label5)
        Me.tabMenu.Controls.Add(Me.lbltable)
        Me.tabMenu.Controls.Add(Me.TrackBar1)
        Me.tabMenu.Location = New System.Drawing.Point(4, 4)
        Me.tabMenu.Size = New System.Drawing.Size(232, 246)
        Me.tabMenu.Text = "Menu"
        Me.treeMenu.CheckBoxes = True
        Me.treeMenu.ContextMenu = Me.ContextMenu1
        Me.treeMenu.ImageIndex = -1
        Me.treeMenu.Location = New System.Drawing.Point(0, 24)
        TreeNode1.ImageIndex = 0
        TreeNode1.Text = "Menu"
        Me.treeMenu.Nodes.Add(TreeNode1)
        Me.treeMenu.SelectedImageIndex = -1
        Me.treeMenu.Size = New System.Drawing.Size(240, 192)
        Me.ContextMenu1.MenuItems.Add(Me.mnuMemo)
        Me.mnuMemo.Text = "Memo"
        Me.picTitle.Image = CType(resources.GetObject("picTitle.Image"), System.Drawing.Image)
        Me.picTitle.Size = New System.Drawing.Size(240, 24)
        Me.Label5.Location = New System.Drawing.Point(0, 224)
        Me.Label5.Size = New System.Drawing.Size(40, 16)
        Me.Label5.Text = "Table:"
        Me.lbltable.Location = New System.Drawing.Point(48, 224)
        Me.lbltable.Size = New System.Drawing.Size(24, 16)
        Me.lbltable.Text = "0"
        Me.TrackBar1.Location = New System.Drawing.Point(80, 216)
        Me.TrackBar1.Size = New System.Drawing.Size(152, 45)
        Me.tabSettings.Controls.Add(Me.Label9)
        Me.tabSettings.Controls.Add(Me.BatteryLife1)
        Me.tabSettings.Controls.Add(Me.btnSaveSettings)
        Me.tabSettings.Controls.Add(Me.lblversion)
        Me.tabSettings.Controls.Add(Me.PictureBox2)
        Me.tabSettings.Controls.Add(Me.txtHostName)
        Me.tabSettings.Controls.Add(Me.txtPortNum)
        Me.tabSettings.Controls.Add(Me.Label4)
        Me.tabSettings.Controls.Add(Me.Label3)
        Me.tabSettings.Controls.Add(Me.txtMaxTable)
        Me.tabSettings.Controls.Add(Me.label1)
        Me.tabSettings.Location = New System.Drawing.Point(4, 4)
        Me.tabSettings.Size = New System.Drawing.Size(232, 246)
        Me.tabSettings.Text = "Settings"
        Me.Label9.Location = New System.Drawing.Point(8, 192)
        Me.Label9.Size = New System.Drawing.Size(80, 24)
        Me.Label9.Text = "Battery status"
        Me.BatteryLife1.Location = New System.Drawing.Point(104, 184)
        Me.BatteryLife1.Size = New System.Drawing.Size(104, 24)
        Me.btnSaveSettings.Location = New System.Drawing.Point(8, 48)
        Me.btnSaveSettings.Size = New System.Drawing.Size(56, 24)
        Me.btnSaveSettings.Text = "Save"
        Me.lblversion.Location = New System.Drawing.Point(8, 16)
        Me.lblversion.Size = New System.Drawing.Size(112, 16)
        Me.lblversion.Text = "Versie"
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(128, 16)
        Me.PictureBox2.Size = New System.Drawing.Size(104, 64)
        Me.txtHostName.Location = New System.Drawing.Point(104, 88)
        Me.txtHostName.Size = New System.Drawing.Size(96, 20)
        Me.txtHostName.Text = ""
        Me.txtPortNum.Location = New System.Drawing.Point(104, 120)
        Me.txtPortNum.Size = New System.Drawing.Size(96, 20)
        Me.txtPortNum.Text = ""
        Me.Label4.Location = New System.Drawing.Point(8, 120)
        Me.Label4.Size = New System.Drawing.Size(48, 16)
        Me.Label4.Text = "Port:"
        Me.Label3.Location = New System.Drawing.Point(8, 152)
        Me.Label3.Size = New System.Drawing.Size(56, 16)
        Me.Label3.Text = "Tables"
        Me.txtMaxTable.Location = New System.Drawing.Point(104, 152)
        Me.txtMaxTable.Size = New System.Drawing.Size(32, 20)
        Me.txtMaxTable.Text = ""
        Me.label1.Location = New System.Drawing.Point(8, 88)
        Me.label1.Size = New System.Drawing.Size(72, 16)
        Me.label1.Text = "Servername"
        Me.tabEmployees.Controls.Add(Me.Label8)
        Me.tabEmployees.Controls.Add(Me.lblTitle)
        Me.tabEmployees.Controls.Add(Me.Label7)
        Me.tabEmployees.Controls.Add(Me.btnSave)
        Me.tabEmployees.Controls.Add(Me.Label2)
        Me.tabEmployees.Controls.Add(Me.lbEmployee)
        Me.tabEmployees.Location = New System.Drawing.Point(4, 4)
        Me.tabEmployees.Size = New System.Drawing.Size(232, 246)
        Me.tabEmployees.Text = "Employees"
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle))
        Me.Label8.Location = New System.Drawing.Point(80, 200)
        Me.Label8.Size = New System.Drawing.Size(136, 16)
        Me.Label8.Text = "Currently connected:"
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.Location = New System.Drawing.Point(80, 216)
        Me.lblTitle.Size = New System.Drawing.Size(136, 16)
        Me.Label7.Location = New System.Drawing.Point(8, 8)
        Me.Label7.Size = New System.Drawing.Size(80, 16)
        Me.Label7.Text = "Employees"
        Me.btnSave.Location = New System.Drawing.Point(8, 216)
        Me.btnSave.Size = New System.Drawing.Size(56, 24)
        Me.btnSave.Text = "Save"
        Me.Label2.Location = New System.Drawing.Point(8, 184)
        Me.Label2.Size = New System.Drawing.Size(216, 16)
        Me.Label2.Text = "Select an employee"
        Me.lbEmployee.Location = New System.Drawing.Point(8, 24)
        Me.lbEmployee.Size = New System.Drawing.Size(224, 158)
        Me.tabInfo.Controls.Add(Me.txtKey)
        Me.tabInfo.Controls.Add(Me.Label14)
        Me.tabInfo.Controls.Add(Me.txtProdID)
        Me.tabInfo.Controls.Add(Me.txtEmail)
        Me.tabInfo.Controls.Add(Me.txtName)
        Me.tabInfo.Controls.Add(Me.Label13)
        Me.tabInfo.Controls.Add(Me.Label12)
        Me.tabInfo.Controls.Add(Me.Label11)
        Me.tabInfo.Controls.Add(Me.btnActivate)
        Me.tabInfo.Controls.Add(Me.Label10)
        Me.tabInfo.Location = New System.Drawing.Point(4, 4)
        Me.tabInfo.Size = New System.Drawing.Size(232, 246)
        Me.tabInfo.Text = "About"
        Me.txtKey.Location = New System.Drawing.Point(72, 160)
        Me.txtKey.Size = New System.Drawing.Size(152, 20)
        Me.txtKey.Text = ""
        Me.Label14.Location = New System.Drawing.Point(8, 160)
        Me.Label14.Size = New System.Drawing.Size(64, 16)
        Me.Label14.Text = "Key:"
        Me.txtProdID.Location = New System.Drawing.Point(72, 128)
        Me.txtProdID.Size = New System.Drawing.Size(152, 20)
        Me.txtProdID.Text = ""
        Me.txtEmail.Location = New System.Drawing.Point(72, 96)
        Me.txtEmail.Size = New System.Drawing.Size(152, 20)
        Me.txtEmail.Text = ""
        Me.txtName.Location = New System.Drawing.Point(72, 64)
        Me.txtName.Size = New System.Drawing.Size(152, 20)
        Me.txtName.Text = ""
        Me.Label13.Location = New System.Drawing.Point(8, 128)
        Me.Label13.Size = New System.Drawing.Size(64, 16)
        Me.Label13.Text = "ProductID:"
        Me.Label12.Location = New System.Drawing.Point(8, 96)
        Me.Label12.Size = New System.Drawing.Size(56, 16)
        Me.Label12.Text = "Email:"
        Me.Label11.Location = New System.Drawing.Point(8, 64)
        Me.Label11.Size = New System.Drawing.Size(56, 16)
        Me.Label11.Text = "Name:"
        Me.btnActivate.Location = New System.Drawing.Point(16, 24)
        Me.btnActivate.Size = New System.Drawing.Size(208, 24)
        Me.btnActivate.Text = "Activate Full Version!"
        Me.Label10.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold)
        Me.Label10.Location = New System.Drawing.Point(8, 200)
        Me.Label10.Size = New System.Drawing.Size(168, 16)
        Me.Label10.Text = "Registration Info"
        Me.tabChat.Controls.Add(Me.lstStatus)
        Me.tabChat.Controls.Add(Me.btnBroadCast)
        Me.tabChat.Controls.Add(Me.txtBroadCast)
        Me.tabChat.Location = New System.Drawing.Point(4, 4)
        Me.tabChat.Size = New System.Drawing.Size(232, 246)
        Me.tabChat.Text = "Chat"
        Me.lstStatus.Location = New System.Drawing.Point(8, 40)
        Me.lstStatus.Size = New System.Drawing.Size(216, 197)
        Me.btnBroadCast.Location = New System.Drawing.Point(8, 8)
        Me.btnBroadCast.Size = New System.Drawing.Size(48, 24)
        Me.btnBroadCast.Text = "Chat!"
        Me.txtBroadCast.Location = New System.Drawing.Point(64, 8)
        Me.txtBroadCast.Size = New System.Drawing.Size(160, 20)
        Me.txtBroadCast.Text = ""
        Me.tabOrders.Controls.Add(Me.dgTableOrders)
        Me.tabOrders.Controls.Add(Me.Label6)
        Me.tabOrders.Location = New System.Drawing.Point(4, 4)
        Me.tabOrders.Size = New System.Drawing.Size(232, 246)
        Me.tabOrders.Text = "Orders"
        Me.dgTableOrders.Location = New System.Drawing.Point(8, 24)
        Me.dgTableOrders.Size = New System.Drawing.Size(224, 216)
        Me.Label6.Location = New System.Drawing.Point(8, 8)
        Me.Label6.Size = New System.Drawing.Size(112, 20)
        Me.Label6.Text = "Outstanding orders"
        Me.imgList.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        Me.imgList.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        Me.imgList.Images.Add(CType(resources.GetObject("resource2"), System.Drawing.Image))
        Me.imgList.Images.Add(CType(resources.GetObject("resource3"), System.Drawing.Image))
        Me.imgList.Images.Add(CType(resources.GetObject("resource4"), System.Drawing.Image))
        Me.imgList.Images.Add(CType(resources.GetObject("resource5"), System.Drawing.Image))
        Me.imgList.ImageSize = New System.Drawing.Size(16, 16)
        Me.ToolBar1.Buttons.Add(Me.ToolBarButton3)
        Me.ToolBar1.Buttons.Add(Me.ToolBarButton4)
        Me.ToolBar1.Buttons.Add(Me.ToolBarButton5)
        Me.ToolBar1.Buttons.Add(Me.ToolBarButton6)
        Me.ToolBar1.Buttons.Add(Me.tbOrder)
        Me.ToolBar1.ImageList = Me.imgListDiv
        Me.ToolBar1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ToolBarButton3.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        Me.ToolBarButton4.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        Me.ToolBarButton5.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        Me.ToolBarButton6.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        Me.tbOrder.ImageIndex = 0
        Me.imgListDiv.Images.Add(CType(resources.GetObject("resource6"), System.Drawing.Image))
        Me.imgListDiv.ImageSize = New System.Drawing.Size(16, 16)
        Me.lblStatus.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular)
        Me.lblStatus.Location = New System.Drawing.Point(0, 272)
        Me.lblStatus.Size = New System.Drawing.Size(240, 24)
        Me.lblStatus.Text = "Offline"
        Me.BatteryMonitor1.Enabled = True
        Me.BatteryMonitor1.PrimaryBatteryLifeTrigger = 30
        Me.BackColor = System.Drawing.Color.Silver
        Me.ClientSize = New System.Drawing.Size(240, 296)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.ToolBar1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Text = "DigiWaiter PDA"

    End Sub

    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConnect As System.Windows.Forms.MenuItem
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents imgList As System.Windows.Forms.ImageList
    Friend WithEvents treeMenu As System.Windows.Forms.TreeView
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents tabChat As System.Windows.Forms.TabPage
    Friend WithEvents txtBroadCast As System.Windows.Forms.TextBox
    Friend WithEvents btnBroadCast As System.Windows.Forms.Button
    Friend WithEvents lstStatus As System.Windows.Forms.ListBox
    Friend WithEvents ToolBar1 As System.Windows.Forms.ToolBar
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents tbOrder As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton6 As System.Windows.Forms.ToolBarButton
    Friend WithEvents tabOrders As System.Windows.Forms.TabPage
    Friend WithEvents dgTableOrders As System.Windows.Forms.DataGrid
    Friend WithEvents ToolBarButton5 As System.Windows.Forms.ToolBarButton
    Friend WithEvents mnuLopendeOrders As System.Windows.Forms.MenuItem
    Friend WithEvents TrackBar1 As System.Windows.Forms.TrackBar
    Friend WithEvents lbltable As System.Windows.Forms.Label
    Friend WithEvents ToolBarButton4 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton3 As System.Windows.Forms.ToolBarButton
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents picTitle As System.Windows.Forms.PictureBox
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents imgListDiv As System.Windows.Forms.ImageList
    Friend WithEvents BatteryMonitor1 As OpenNETCF.Windows.Forms.BatteryMonitor
    Friend WithEvents BatteryLife1 As OpenNETCF.Windows.Forms.BatteryLife
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents tmrEierwekker As System.Windows.Forms.Timer
    Friend WithEvents tabInfo As System.Windows.Forms.TabPage
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents btnActivate As System.Windows.Forms.Button
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents txtProdID As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents mnuRegister As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents txtKey As System.Windows.Forms.TextBox
    Friend WithEvents ContextMenu1 As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuMemo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPrint As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNew As System.Windows.Forms.MenuItem
    Friend WithEvents tabSettings As System.Windows.Forms.TabPage
    Friend WithEvents tabEmployees As System.Windows.Forms.TabPage
    Friend WithEvents txtHostName As System.Windows.Forms.TextBox
    Friend WithEvents txtPortNum As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtMaxTable As System.Windows.Forms.TextBox
    Friend WithEvents label1 As System.Windows.Forms.Label
    Friend WithEvents lblversion As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lbEmployee As System.Windows.Forms.ListBox
    Friend WithEvents btnSaveSettings As System.Windows.Forms.Button
    Friend WithEvents tabMenu As System.Windows.Forms.TabPage
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label

#End Region

End Class
