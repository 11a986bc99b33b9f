' Runs a handheld waiter client that connects to a server over a UserConnection, builds orders
' from a menu tree and shows the server's replies. Outgoing requests are pipe-separated strings
' such as "CONNECT|name", "REQMENU|", "ORDER|xml", "REQTABLE|n", "PRINT|n" and "CLOSE|n".
' OnLineReceived dispatches on the first pipe field of each incoming line. Menu and
' outstanding-order payloads are first written to XML files in the program folder and then read
' back into the tree view or the grid. An order is written by walking the checked quantity nodes
' into order.xml through a shared XmlTextWriter, and that file's text is sent. A separate key
' check over install.xml decides which title picture is shown and whether the shutdown timer runs.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports DigiWaiterPDA.CEKiosk
Imports System.Collections.Specialized
Imports System.Xml

Public Class MainForm

    ''' <summary>
    ''' Starts False in SendOrder and is set True by CheckedNodes whenever it writes an order line,
    ''' so it tells SendOrder whether any quantity was checked.
    ''' </summary>
    Private Ready4Send As Boolean
    ''' <summary>
    ''' Counter advanced by 100 on every tmrEierwekker tick; the tick handler closes the form once
    ''' it passes its limits.
    ''' </summary>
    Public Kooktijd As Double

    ''' <summary>
    ''' Path of the order file that WriteXMLFile writes and ReadXMLFile then reopens.
    ''' </summary>
    Private Shared MyXmlString As String
    ''' <summary>
    ''' Holds the text of the last order file; NewOrder clears it and SendOrder sends it after
    ''' "ORDER|".
    ''' </summary>
    Private Shared MyString As String

    Private MyCommonIOTool As New IOTool

    ''' <summary>
    ''' Shared writer that SaveXMLOrder opens and CheckedNodes writes into, so CheckedNodes may only
    ''' run while SaveXMLOrder has it open.
    ''' </summary>
    Shared pXTWWriter As XmlTextWriter

    ''' <summary>
    ''' Pause in milliseconds read from the "Sleepsetting" value, used after connecting and when a
    ''' JOIN reply arrives.
    ''' </summary>
    Private MySleep As Integer

    ''' <summary>
    ''' Replaced with a new instance on every ConnectToServer call; the handlers are attached to
    ''' each new instance.
    ''' </summary>
    Private MFclient As UserConnection

    ''' <summary>
    ''' Opened in append mode when the form is created and closed in MainForm_Closing; Log writes to
    ''' any TextWriter passed to it.
    ''' </summary>
    Private LogWriter As StreamWriter = File.AppendText(IOTool.GetThisDir() & "\log.txt")

    ''' <summary>
    ''' Tafel1 and KeukenOpen are set together by the key checks; KeukenOpen picks the title picture
    ''' in LoadTitlePic.
    ''' </summary>
    Private Tafel1 As Boolean
    Private KeukenOpen As Boolean

#Region "Class Level Variables"

    ''' <summary>
    ''' Rebuilds the tab control in a fixed order, which gives Menu index 0 and Orders index 1; the
    ''' REQTABLE reply uses index 1 directly, while other code looks tabs up by their text through
    ''' FindTabControl.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Attached by hand rather than with Handles; it swaps the tree's context menu depending on
        ' the node that was selected.
        AddHandler treeMenu.AfterSelect, AddressOf Me.treeView_AfterSelect
        'Add any initialization after the InitializeComponent() call.

        ' PDA stuff
        TabControl1.Controls.Clear()
        ' The designer's pages are removed first and then added back one by one, so this Add
        ' order, not the designer's, decides the tab indexes.
        TabControl1.Controls.Add(tabMenu)
        tabMenu.Text = "Menu"

        TabControl1.Controls.Add(tabOrders)
        tabOrders.Text = "Orders"

        TabControl1.Controls.Add(tabChat)
        tabChat.Text = "Chat"

        TabControl1.Controls.Add(tabEmployees)
        tabEmployees.Text = "Employees"

        TabControl1.Controls.Add(tabSettings)
        tabSettings.Text = "Settings"

        TabControl1.Controls.Add(tabInfo)
        tabInfo.Text = "About"

        TabControl1.SelectedIndex = 0
        ' 240 by 272 pixels fits the tabs to the handheld screen under the title area.
        TabControl1.Size = New Size(240, 272)
        ' Category and product nodes later take their image index from XML values, so those values
        ' must be valid indexes in imgList.
        treeMenu.ImageList = imgList
        treeMenu.ImageIndex = 0


    End Sub

#End Region

#Region " Events Open"

    'Event vars
    Public Event CSBValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)


#End Region

#Region " Form Load - Event Handler "

    ''' <summary>
    ''' The steps run in this order: kiosk mode and battery timeout, a fixed 4000 ms wait, the key
    ''' check, the title picture, the settings, and finally the connection.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim MyKiosk As Kiosk = New Kiosk(Me)
        MyKiosk.Start()

        Dim MyDevice As Device = New Device()
        MyDevice.SetBatteryTimeOut()
        MyDevice = Nothing

        ' Blocks the UI thread for four seconds before any of the form is filled in.
        Thread.Sleep(4000)

        ' Must run before LoadTitlePic because it sets KeukenOpen, which picks the picture.
        SetUpNoGrid()

        LoadTitlePic()

        lblTitle.BackColor = Color.Silver
        lblStatus.BackColor = Color.Silver

        ' PORT_NUM and HOSTNAME are shared with the connection code, so they must be set before
        ' ConnectToServer runs.
        PORT_NUM = [Global].Settings.GetString("PortNumber")
        HOSTNAME = [Global].Settings.GetString("HostName")
        EMPLOYEENAME = [Global].Settings.GetString("Employee")
        ' The stored string is converted implicitly to an integer; a non-numeric stored value
        ' raises an exception here.
        TrackBar1.Maximum = [Global].Settings.GetString("MaxTable")
        txtPortNum.Text = PORT_NUM.ToString
        txtHostName.Text = HOSTNAME
        txtMaxTable.Text = TrackBar1.Maximum.ToString


        ' Shows only the major, minor and build parts of the assembly version, for example 1.2.3
        ' from 1.2.3.4.
        Dim Version As System.Reflection.AssemblyName
        Version = System.Reflection.Assembly.GetExecutingAssembly().GetName
        lblversion.Text = String.Format("Version {0}.{1}.{2}", _
        Version.Version.Major, Version.Version.Minor, Version.Version.Build)

        ' An empty host name means nothing was ever saved, so the user is offered a jump to the
        ' Settings tab before the connection attempt below.
        If HOSTNAME = "" Then
            If MessageBox.Show("Would you like to set the servername (hostname)?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                TabControl1.SelectedIndex = FindTabControl("Settings")
            End If
        End If
        ' Also implicitly converted from the stored string to an integer.
        MySleep = [Global].Settings.GetString("Sleepsetting")
        lblTitle.Text = EMPLOYEENAME
        tabMenu.BackColor = Color.Silver
        tabChat.BackColor = Color.Silver
        tabOrders.BackColor = Color.Silver
        tabSettings.BackColor = Color.Silver
        tabEmployees.BackColor = Color.Silver
        tabInfo.BackColor = Color.Silver
        treeMenu.BackColor = Color.Silver

        ' The connection is made last, after the employee name it sends has been loaded.
        ConnectToServer()
        Thread.Sleep(MySleep)
    End Sub

#End Region

#Region " Connect To Server "

    ''' <summary>
    ''' Builds order.xml from the checked tree nodes, reads it back and sends its text. The buttons
    ''' stay disabled until an ORDERACCEPTED reply runs EnableButtons.
    ''' </summary>
    Private Sub SendOrder()
        ' Reset before writing so a leftover True from an earlier order cannot send an empty
        ' order.
        Ready4Send = False
        Try
            lblStatus.Text = "Order's being transferred.."
            ' WriteXMLFile must come before ReadXMLFile because ReadXMLFile reopens the same path
            ' from MyXmlString.
            WriteXMLFile()
            ReadXMLFile()
            Dim result As Byte()
            ' The order text becomes ASCII bytes and is encrypted with the "Passphrase" setting
            ' into result.
            Dim order As Byte() = Encoding.ASCII.GetBytes(MyString)
            result = Crypto.Encrypt([Global].Settings.GetString("Passphrase"), order)
            ' True only if CheckedNodes found at least one checked quantity node during the write
            ' above.
            If Ready4Send Then
                ' The XML is joined to the command with a pipe; OnLineReceived on the other side
                ' of this protocol splits on the same character.
                MFclient.SendData("ORDER|" & MyString)
                DisableButtons()
            Else
                MsgBox("No items selected?", MsgBoxStyle.Exclamation, Me.Text)
                lblStatus.Text = "No items selected?"
            End If

        Catch ex As Exception
            lblStatus.Text = "Error"
            lblStatus.Text += " " & ex.Message
        End Try

    End Sub
    ''' <summary>
    ''' Locks the order, broadcast, outstanding-order, connect and exit controls while a request is
    ''' waiting for the server's answer.
    ''' </summary>
    Public Sub DisableButtons()
        tbOrder.Enabled = False
        btnBroadCast.Enabled = False
        mnuLopendeOrders.Enabled = False
        mnuConnect.Enabled = False
        mnuExit.Enabled = False
    End Sub
    ''' <summary>
    ''' Has the EventHandler signature so OnLineReceived can pass it to Invoke; it runs on
    ''' ORDERACCEPTED, REQMENU and REQTABLE replies.
    ''' </summary>
    Public Sub EnableButtons(ByVal sender As Object, ByVal e As System.EventArgs)
        tbOrder.Enabled = True
        btnBroadCast.Enabled = True
        mnuLopendeOrders.Enabled = True
        mnuConnect.Enabled = True
        mnuExit.Enabled = True
    End Sub
    ''' <summary>
    ''' Writes two lines per entry, first the current time and date and then the indented message,
    ''' and flushes so each entry reaches the file at once.
    ''' </summary>
    Public Shared Sub Log(ByVal logMessage As String, ByVal w As TextWriter)
        w.WriteLine("{0} {1}", DateTime.Now.ToLongTimeString, _
             DateTime.Now.ToLongDateString())
        w.WriteLine("  :{0}", logMessage)
        ' Update the underlying file.
        w.Flush()
    End Sub

    ''' <summary>
    ''' Asks the server for the menu; the tree is filled later, when the REQMENU reply arrives in
    ''' OnLineReceived.
    ''' </summary>
    Private Sub NewOrder()
        Try
            treeMenu.Enabled = False
            lblStatus.Text = "Fetching data..."
            ' Clears the previous order text so a new order starts without it.
            MyString = ""
            ' The tree is enabled again straight after the request is sent, not after the reply.
            MFclient.SendData("REQMENU|")
            treeMenu.Enabled = True
        Catch ex As Exception
            lblStatus.Text = "Error"
            lblStatus.Text += " " & ex.Message
        End Try

    End Sub
    ''' <summary>
    ''' Loads one of two embedded JPEG resources by manifest name; the name must match the
    ''' resource's namespace and file name or the stream is Nothing.
    ''' </summary>
    Private Sub LoadTitlePic()
        If Not KeukenOpen Then
            picTitle.Image = New System.Drawing.Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.Title metal unreg.jpg"))
        Else
            picTitle.Image = New System.Drawing.Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.Title metal small.jpg"))
        End If
    End Sub
    ''' <summary>
    ''' Writes the order to order.xml in the program folder and keeps that path for ReadXMLFile.
    ''' </summary>
    Private Sub WriteXMLFile()
        MyXmlString = IOTool.GetThisDir & "\order.xml"
        SaveXMLOrder(MyXmlString)
    End Sub

    ''' <summary>
    ''' Reads the whole order file back as text into MyString for SendOrder.
    ''' </summary>
    Private Sub ReadXMLFile()
        Dim MyReader As New StreamReader(New FileStream(MyXmlString, FileMode.Open))
        MyString = MyReader.ReadToEnd
        MyReader.Close()
    End Sub
    ''' <summary>
    ''' Creates a fresh connection and attaches the line and error handlers. It reads Connected
    ''' right after construction, so the connection outcome must be known once the constructor
    ''' returns.
    ''' </summary>
    Private Sub ConnectToServer()
        MFclient = New UserConnection()
        AddHandler MFclient.LineReceived, AddressOf Me.OnLineReceived
        AddHandler MFclient.UserConnError, AddressOf Me.UserConError
        ' When not connected the flag is set to False again and only a status message is shown; no
        ' CONNECT is sent.
        If MFclient.Connected = False Then
            MFclient.Connected = False
            DisplayText("Error - Check your (WiFi) settings!")
        Else
            Me.Show()
            ' Introduces this employee to the server; the expected replies are JOIN, or REFUSE
            ' when the name is already connected.
            MFclient.SendData("CONNECT|" & EMPLOYEENAME)
        End If
    End Sub
    ''' <summary>
    ''' Dispatches each server line on its first pipe field; the second field, when present, carries
    ''' a message, a table number or an XML payload.
    ''' </summary>
    Private Sub OnLineReceived(ByVal sender As UserConnection, ByVal data As String)
        Dim athData() As String
        Try
            ' For "TABLECLOSED|7", athData(0) is "TABLECLOSED" and athData(1) is "7"; a command
            ' without a pipe has no element 1, and any handler that reads athData(1) then throws
            ' into the Catch below.
            athData = data.Split("|"c)
            Select Case athData(0)
                ' Server broadcasts are shown in the status label and also kept in the chat list,
                ' unlike CHAT lines, which are only shown in the label.
                Case "BROAD"
                    DisplayText("ServerMessage: " & athData(1) & Chr(13) & Chr(10))
                    lstStatus.Items.Add(athData(1))
                    Dim MyPlayer As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.ringin.wav"))
                    MyPlayer.Play()
                Case "CHAT"
                    DisplayText(athData(1) & Chr(13) & Chr(10))
                    Dim MyPlayer2 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.ringin.wav"))
                    MyPlayer2.Play()
                Case "EMPTYTABLE"
                    DisplayText("No outstanding orders for table: " & athData(1))
                    Dim MyPlayer3 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.error.wav"))
                    MyPlayer3.Play()
                Case "ERRORUPDATE"
                    Dim MyPlayer4 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.error.wav"))
                    MyPlayer4.Play()
                    DisplayText("Error updating order!")
                ' The server accepted the CONNECT; after the configured pause the menu is
                ' requested, and its reply fills the tree.
                Case "JOIN"
                    DisplayText("Connecting to: " & HOSTNAME)
                    Thread.Sleep(MySleep)
                    DisplayText("Fetching menu.")
                    Dim MyPlayer5 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.ready.wav"))
                    MyPlayer5.Play()
                    tabMenu.BackColor = Color.Silver
                    NewOrder()
                    TabControl1.SelectedIndex = 0
                ' ILLEGALSTRING, QUIT and TRYAGAIN all mark the connection as down, lock the menu
                ' tree and color the Menu tab tomato until the user reconnects.
                Case "ILLEGALSTRING"
                    DisplayText("Minor problem connecting to: " & HOSTNAME & " , please try again!")
                    Dim MyPlayer6 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.error.wav"))
                    MyPlayer6.Play()
                    MFclient.Connected = False
                    treeMenu.Enabled = False
                    tabMenu.BackColor = Color.Tomato
                Case "NOTHINGTOPRINT"
                    DisplayText("There's nothing to print for table: " & athData(1))
                    Dim MyPlayer7 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.error.wav"))
                    MyPlayer7.Play()
                ' Re-enables the controls that SendOrder disabled; Invoke runs EnableButtons on
                ' the thread that owns the form.
                Case "ORDERACCEPTED"
                    DisplayText("Order's processed on: " & HOSTNAME)
                    Dim MyPlayer8 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.blip.wav"))
                    MyPlayer8.Play()
                    MsgBox("Order's processed on: " & HOSTNAME, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "DigiWaiter PDA")
                    Me.Invoke(New EventHandler(AddressOf EnableButtons))
                ' The invoice is ready, so the user is asked whether to close the table;
                ' CloseTable sends CLOSE only on OK.
                Case "ORDERPRINTED"
                    DisplayText("Invoice for table: " & athData(1) & " is ready!")
                    Dim MyPlayer9 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.printer.wav"))
                    MyPlayer9.Play()
                    CloseTable(athData(1))
                Case "QUIT"
                    DisplayText(HOSTNAME & " is  down, please try again later")
                    tabMenu.BackColor = Color.Tomato
                    MFclient.Connected = False
                    treeMenu.Enabled = False
                    Dim MyPlayer6 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.error.wav"))
                    MyPlayer6.Play()
                ' The chosen employee is already online, so the employee list is loaded and the
                ' Employees tab is shown so another name can be picked.
                Case "REFUSE"
                    DisplayText("Employee's already connected!")
                    Dim MyPlayer2 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.error.wav"))
                    MyPlayer2.Play()
                    tabMenu.BackColor = Color.Tomato
                    Application.DoEvents()
                    treeMenu.Enabled = False
                    LoadEmployees()
                    Me.Invoke(New MethodInvoker(Sub() TabControl1.SelectedIndex = FindTabControl("Employees")))
                ' Saves the menu XML to assortiment.xml and then rebuilds the tree from that file
                ' on the form's thread; LoadEmployees also reads its employee table from this
                ' file.
                Case "REQMENU"
                    WriteXMLMenu(athData(1), "\assortiment.xml")
                    treeMenu.Enabled = True
                    Me.Invoke(New EventHandler(AddressOf FillTreeView))
                    DisplayText(HOSTNAME & " is ready for: " & EMPLOYEENAME)
                    Me.Invoke(New EventHandler(AddressOf EnableButtons))

                ' Saves the outstanding orders to lopendeorders.xml, binds them to the grid and
                ' switches to index 1, which the constructor set to the Orders tab.
                Case "REQTABLE"
                    WriteXMLMenu(athData(1), "\lopendeorders.xml")
                    dgTableOrders.Invoke(New EventHandler(AddressOf UpdateFetchGrid))
                    Me.Invoke(New MethodInvoker(Sub() TabControl1.SelectedIndex = 1))
                    Dim MyPlayer9 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.reminder.wav"))
                    MyPlayer9.Play()
                    Me.Invoke(New EventHandler(AddressOf EnableButtons))
                ' Answered only on the console; nothing is sent back to the server.
                Case "RUOK?"
                    Console.WriteLine("OK")
                Case "TABLECLOSED"
                    DisplayText("Table: " & athData(1) & " has been closed!")
                    Dim MyPlayer9 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.reminder.wav"))
                    MyPlayer9.Play()
                Case "TABLEINCOMPLETE"
                    DisplayText("Not all items are picked for table " & athData(1))
                    Dim MyPlayer9 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.error.wav"))
                    MyPlayer9.Play()
                Case "TRYAGAIN"
                    DisplayText("Employee's removed on server, please try again!")
                    Dim MyPlayer11 As CFSound = New CFSound(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DigiWaiterPDA.error.wav"))
                    MyPlayer11.Play()
                    MFclient.Connected = False
                    treeMenu.Enabled = False
                    tabMenu.BackColor = Color.Tomato
            End Select

        Catch ex As Exception
            MsgBox(ex.ToString & " " & athData(0), MsgBoxStyle.Critical, "LineReceived 1")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the connection error text in a dialog and in the status label, and marks the Menu tab
    ''' tomato.
    ''' </summary>
    Private Sub UserConError(ByVal sender As UserConnection, ByVal data As String)
        MsgBox(data)
        DisplayText(data)
        tabMenu.BackColor = Color.Tomato
    End Sub

#End Region

#Region " Tree View of Menu "

    ''' <summary>
    ''' Rebuilds the menu tree from assortiment.xml with a fixed shape: the root node holds
    ''' categories, each category holds products, and each product holds one plain child node per
    ''' row of the qty table.
    ''' </summary>
    Private Sub FillTreeView(ByVal sender As Object, ByVal e As EventArgs)
        Dim MyDs As New DataSet
        Dim MyHash As ListDictionary
        Dim shrStartNode As Integer
        Dim shrXMLRowNode As Integer
        Dim shrTree As Integer
        Try

            '_____ Clear the Treeview _____
            If treeMenu.Nodes(0).Nodes.Count > 0 Then

                ' Removes the existing categories from the last index down to 0, so each Remove
                ' takes the current last child; with 3 children the indexes removed are 2, 1, then
                ' 0.
                treeMenu.CollapseAll()
                shrTree = treeMenu.Nodes(0).Nodes.Count - 1
                For shrXMLRowNode = 0 To treeMenu.Nodes(0).Nodes.Count - 1
                    treeMenu.Nodes(0).Nodes(shrTree).Remove()
                    shrTree = shrTree - 1
                Next

            End If

            '_____ Populate the Treeview _____
            MyDs.Clear()
            ' Expects tables named Categories, Products and qty; a missing table gives Nothing,
            ' and reading Rows from it throws into the Catch.
            MyDs.ReadXml(IOTool.GetThisDir & "\assortiment.xml")

            ' Maps each category id, as text, to its tree node so products can find their parent
            ' by id.
            MyHash = New ListDictionary
            For Each MyRowBig As DataRow In MyDs.Tables("Categories").Rows
                Dim HoofdNode As New InheritTreeNode
                HoofdNode.Text = MyRowBig.Item(1)
                ' Category column 3 is the image index and column 0 the id; both must parse as
                ' integers.
                shrStartNode = Integer.Parse(MyRowBig.Item(3).ToString)
                shrXMLRowNode = Integer.Parse(MyRowBig.Item(0).ToString)
                HoofdNode.ImageIndex = shrStartNode
                HoofdNode.SelectedImageIndex = shrStartNode
                treeMenu.Nodes(0).Nodes.Add(HoofdNode)
                MyHash(MyRowBig.Item(0).ToString) = HoofdNode
            Next MyRowBig
            For Each MyRowSmall As DataRow In MyDs.Tables("Products").Rows
                Dim itemsnode As New InheritTreeNode
                itemsnode.Text = MyRowSmall.Item(1).ToString()
                Dim parent As String = MyRowSmall.Item(0).ToString
                ' A product whose parent id has no category leaves node as Nothing; the Add throws
                ' and the rest of the tree is not built.
                Dim node As TreeNode = CType(MyHash(parent), TreeNode)
                node.Nodes.Add(itemsnode)
                ' The category id itself becomes the product's image index, so for category 2 the
                ' products show image 2.
                itemsnode.ImageIndex = CInt(parent)
                itemsnode.SelectedImageIndex = CInt(parent)
                ' Product column 4 goes into Tag and is later written as the artikelnummer of the
                ' order.
                itemsnode.Tag = MyRowSmall.Item(4).ToString
                itemsnode.ItemNode = True
                ' Every product gets the same quantity choices; if the qty table has rows "1", "2"
                ' and "3", each product gets those three children.
                For Each dataRow As DataRow In MyDs.Tables("qty").Rows
                    itemsnode.Nodes.Add(New TreeNode(dataRow.Item(0).ToString))
                Next
            Next

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Lets only leaf nodes, the quantities, stay checked, and within one product at most one
    ''' quantity.
    ''' </summary>
    Private Sub treeMenu_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles treeMenu.AfterCheck

        ' Only allow one node to be checked at a time.
        If e.Action = TreeViewAction.Unknown Then Exit Sub
        ' A leaf is a quantity; checking it unchecks its siblings. Checking a category or product
        ' is undone at once.
        If e.Node.Nodes.Count = 0 Then
            treeMenu.SelectedNode = e.Node
            CheckAllBrotherNodes(e.Node, e.Node.Index)
        Else
            ' Unchecking in code raises AfterCheck again with action Unknown, which the guard
            ' above ignores, so this does not loop.
            e.Node.Checked = False
        End If

    End Sub
    ''' <summary>
    ''' Walks the children of the node's parent and unchecks every one whose index differs from
    ''' nodeIndex; each uncheck raises AfterCheck with action Unknown.
    ''' </summary>
    Private Sub CheckAllBrotherNodes(ByVal treeNode As System.Windows.Forms.TreeNode, ByVal nodeIndex As Integer)

        Dim aTreeNode As TreeNode
        For Each aTreeNode In treeNode.Parent.Nodes
            If aTreeNode.Index <> nodeIndex Then aTreeNode.Checked = False ' Only one node can be checked _
            ' in a set of children of the same parent node.
            If aTreeNode.Nodes.Count > 0 Then CheckAllBrotherNodes(aTreeNode, aTreeNode.Index)
        Next

    End Sub
#End Region

#Region " Write order to XML format "

    ''' <summary>
    ''' Opens the shared writer on the given file, writes a Table root and lets CheckedNode add one
    ''' Order element per checked quantity. It returns False on any exception and always closes the
    ''' writer.
    ''' </summary>
    Private Function SaveXMLOrder(ByVal iFileName As String) As Boolean
        Try
            ' Encoding.Default is the device's ANSI code page, so the bytes SendOrder later reads
            ' as text depend on that code page.
            pXTWWriter = New XmlTextWriter(iFileName, Encoding.Default)

            With pXTWWriter
                .Formatting = Formatting.Indented
                .Indentation = 4
                ' Written raw, so the declaration appears exactly as given with no encoding
                ' attribute.
                .WriteRaw("<?xml version=""1.0""?>")
                .WriteComment("Zephyrsoft 2004 - Write order to XML")
                .WriteComment("AUTHOR - Jan Modaal")

                .WriteStartElement("Table")
                ' Must run between the start and end of Table because CheckedNodes writes into the
                ' same shared writer.
                CheckedNode(treeMenu)
                .WriteEndElement()
            End With
            Return True
        Catch
            Return False
        Finally
            pXTWWriter.Close()
        End Try
    End Function
    ''' <summary>
    ''' Walks a node and all its descendants depth first. For each checked node, which AfterCheck
    ''' only allows on quantity leaves, it writes one Order element built from the quantity, its
    ''' product parent and that product's category grandparent.
    ''' </summary>
    Private Function CheckedNodes(ByVal Node As TreeNode) As String
        Dim MyArrayString As String
        Try
            If Node.Checked Then
                ' Marks that at least one line was written, which lets SendOrder send the order.
                Ready4Send = True
                ' The parent is cast to InheritTreeNode because only product nodes carry the memo
                ' and the article number.
                Dim pItemNode As InheritTreeNode = CType(Node.Parent, InheritTreeNode)

                MyArrayString = MyArrayString & Node.Text & ","
                MyArrayString = MyArrayString & pItemNode.Text & ","

                With pXTWWriter
                    .WriteStartElement("Order")
                    .WriteStartElement("Tafel")
                    .WriteString(lbltable.Text)
                    .WriteEndElement()

                    .WriteStartElement("Waiter")
                    .WriteString(EMPLOYEENAME)
                    .WriteEndElement()

                    .WriteStartElement("Type")
                    ' The category name comes from two levels up, quantity to product to category.
                    .WriteString(pItemNode.Parent.Text)
                    .WriteEndElement()

                    .WriteStartElement("Item")
                    .WriteString(pItemNode.Text)
                    .WriteEndElement()

                    .WriteStartElement("QTY")
                    .WriteString(Node.Text)
                    .WriteEndElement()

                    .WriteStartElement("artikelnummer")
                    ' Article number taken from the product's Tag, which FillTreeView filled from
                    ' Products column 4.
                    .WriteString(pItemNode.Tag)
                    .WriteEndElement()

                    ' Written as an empty element with no price.
                    .WriteStartElement("unitprice")
                    .WriteEndElement()

                    .WriteStartElement("DATUM")
                    ' Local time as day/month/year with 24-hour time, for example "05/03/2024
                    ' 14:07".
                    .WriteString(Format(Now(), "dd/MM/yyyy HH:mm"))
                    .WriteEndElement()

                    .WriteStartElement("company")
                    .WriteString("1")
                    .WriteEndElement()

                    .WriteStartElement("notitie")
                    ' The memo set through the context menu on this product; every checked
                    ' quantity of the product carries it.
                    .WriteString(pItemNode.notitie)
                    .WriteEndElement()
                    .WriteEndElement()

                End With
            End If
        Catch ex As Exception

        End Try
        Try
            ' The recursion continues into children whether or not this node was checked, so every
            ' checked quantity in the tree is found.
            For Each oTree As TreeNode In Node.Nodes
                CheckedNodes(oTree)
            Next
        Catch ex As Exception

        End Try
        Return MyArrayString
    End Function

    ''' <summary>
    ''' Overwrites the named file in the program folder with the received text and a trailing line
    ''' break; FileMode.Create truncates any earlier content.
    ''' </summary>
    Public Sub WriteXMLMenu(ByVal MyTransferString As String, ByVal MyFileName As String)
        Dim MyWriter As TextWriter = New StreamWriter(New FileStream(IOTool.GetThisDir & MyFileName, FileMode.Create))
        MyWriter.WriteLine(MyTransferString)
        MyWriter.Close()

    End Sub

    ''' <summary>
    ''' Starts the depth-first walk of CheckedNodes at each top-level node of the tree.
    ''' </summary>
    Private Sub CheckedNode(ByRef NodeTree As TreeView)
        Dim oTree As TreeNode
        Try
            For Each oTree In NodeTree.Nodes
                CheckedNodes(oTree)
            Next
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region " Show all outstanding orders for table X "

    ''' <summary>
    ''' Shows lopendeorders.xml in the grid; the table style is added only the first time, and later
    ''' calls reuse it.
    ''' </summary>
    Private Sub UpdateFetchGrid(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Show all outstanding orders for selected table
        Dim MyDs As New DataSet
        MyDs.Clear()
        ' Binds the first table read from the XML, whatever its name.
        MyDs.ReadXml(IOTool.GetThisDir & "\lopendeorders.xml")
        dgTableOrders.DataSource = MyDs.Tables(0)
        If Not IsNothing(MyDs) Then
            ' The style's mapping name comes from the first table read here, so later files must
            ' produce a first table with the same name for the style to apply.
            If dgTableOrders.TableStyles.Count = 0 Then
                SetupOrderGrid1(MyDs)
            End If
            DisplayText("Outstanding orders fetched for table: " & lbltable.Text)
        Else
            DisplayText("There are no outstanding orders for: " & lbltable.Text)
        End If

    End Sub
    ''' <summary>
    ''' Refresh repaints the label at once, so the text shows even while the UI thread is busy or
    ''' sleeping.
    ''' </summary>
    Private Sub DisplayText(ByVal text As String)
        lblStatus.Text = text
        lblStatus.Refresh()
    End Sub

#End Region

#Region " Broadcast Chat "

    ''' <summary>
    ''' Sends the typed text as CHAT, adds it to the local chat list with the employee name, and
    ''' clears the box; empty text sends nothing.
    ''' </summary>
    Private Sub btnBroadcast_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBroadCast.Click
        ' Display in chat box
        If Not txtBroadCast.Text = "" Then
            MFclient.SendData("CHAT|" & txtBroadCast.Text)
            lstStatus.Items.Add(EMPLOYEENAME & ": " & txtBroadCast.Text)
            txtBroadCast.Text = ""
        End If
    End Sub

#End Region

#Region " New Order "

    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Make a fresh start with a new order..
        NewOrder()
    End Sub

    ''' <summary>
    ''' Reacts only to the order button, and only when a table other than "0" is chosen.
    ''' </summary>
    Private Sub ToolBar1_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick

        If e.Button.Equals(tbOrder) Then
            If Not lbltable.Text = "0" Then
                SendOrder()
                ' The tree is rebuilt from assortiment.xml after sending, which clears all checks
                ' and memos for the next order.
                Me.Invoke(New EventHandler(AddressOf FillTreeView))

            Else
                MsgBox("Please select a table first!", MsgBoxStyle.OkOnly)
            End If
        End If
    End Sub
#End Region

#Region "Miscellaneous"
    ''' <summary>
    ''' The soft input panel is shown while this text box has focus and hidden when it loses focus;
    ''' the same pattern is used for the other text boxes.
    ''' </summary>
    Private Sub txtBroadCast_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBroadCast.GotFocus
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtBroadCast_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBroadCast.LostFocus
        InputPanel1.Enabled = False
    End Sub

    ''' <summary>
    ''' Closes the current connection and ignores any error from Close, so a reconnect can go ahead.
    ''' </summary>
    Private Sub ResetSocket()
        Try
            MFclient.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Asks for the outstanding orders of the chosen table, which the REQTABLE reply shows on the
    ''' Orders tab.
    ''' </summary>
    Private Sub mnuLopendeOrders_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLopendeOrders.Click
        If Not lbltable.Text = "0" Then
            CheckLopendeOrders()
        Else
            MsgBox("Please select a table first!", MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Asks the server to print the chosen table; the reply is ORDERPRINTED or NOTHINGTOPRINT.
    ''' </summary>
    Private Sub mnuPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPrint.Click
        If Not lbltable.Text = "0" Then
            DisplayText("Sending print request to server..")
            MFclient.SendData("PRINT|" & lbltable.Text)
        Else
            MsgBox("Please select a table first!", MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Closes the form only when the typed password matches the fixed value compared below; the
    ''' input panel is opened so it can be typed.
    ''' </summary>
    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuExit.Click

        InputPanel1.Enabled = True
        Dim MyStr As String = InputBox("Password please:", "DigiWaiter PDA")
        If MyStr = "s" Then
            MsgBox("Password accepted!")
            Me.Close()
        Else
            MsgBox("Sorry, wrong password!")
        End If
    End Sub
    ''' <summary>
    ''' Reconnects from scratch: it says goodbye if connected, waits four seconds, closes the socket
    ''' and builds a new connection.
    ''' </summary>
    Private Sub mnuConnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuConnect.Click
        DisplayText("Connecting to server...")
        Try
            If MFclient.Connected = True Then
                MFclient.SendData("DISCONNECT")
            End If
            ' Blocks the UI thread for four seconds between the DISCONNECT and closing the socket.
            Thread.Sleep(4000)
            ResetSocket()
            ' Creates a new UserConnection, so the new host name and port saved in Settings take
            ' effect here.
            ConnectToServer()
            Thread.Sleep(MySleep)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Connect 1")
        End Try
    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not lbltable.Text = "0" Then
            DisplayText("Sending print request to server..")
            MFclient.SendData("PRINT|" & lbltable.Text)
        Else
            MsgBox("Please select a table first!", MsgBoxStyle.OkOnly)
        End If
    End Sub

#End Region

#Region " Fetch all outstanding orders for table "

    ''' <summary>
    ''' Converts the table label to an integer and requests that table's orders only when it is
    ''' above zero; a non-numeric label throws.
    ''' </summary>
    Private Sub CheckLopendeOrders()
        If CType(lbltable.Text, Integer) > 0 Then
            DisplayText("Fetching outstanding orders for table: " & lbltable.Text)
            MFclient.SendData("REQTABLE|" & lbltable.Text)
            DisableButtons()
        Else
            MsgBox("Please select a table first!", MsgBoxStyle.OkOnly)
        End If

    End Sub

#End Region

#Region " Table Grid Setup "

    ''' <summary>
    ''' Builds one grid style with eight columns; each mapping name must match a column name in the
    ''' outstanding-orders XML, or that column stays empty.
    ''' </summary>
    Private Sub SetupOrderGrid1(ByVal MyDs As DataSet)
        Dim TableStyle As New DataGridTableStyle
        With TableStyle
            ' The grid picks a style by matching this mapping name to the bound table's name.
            .MappingName = MyDs.Tables(0).TableName
        End With

        Dim colTable As New DataGridTextBoxColumn
        With colTable
            .HeaderText = "Table"
            .MappingName = "table"
            .Width = 30
        End With

        Dim colCustomer As New DataGridTextBoxColumn
        With colCustomer
            .HeaderText = "Customer"
            .MappingName = "klant"
            ' Width 0 keeps the customer column in the style but hides it.
            .Width = 0
            .NullText = ""
        End With


        Dim colDate As New DataGridTextBoxColumn
        With colDate
            .HeaderText = "Date"
            .MappingName = "datum"
            .Width = 60
            .NullText = ""
        End With

        Dim colCategory As New DataGridTextBoxColumn
        With colCategory
            .HeaderText = "Category"
            .MappingName = "type"
            .Width = 80
            .NullText = ""
        End With

        Dim colItem As New DataGridTextBoxColumn
        With colItem
            .HeaderText = "Item"
            .MappingName = "item"
            .Width = 120
            .NullText = ""
        End With

        Dim colQty As New DataGridTextBoxColumn
        With colQty
            .HeaderText = "Qty"
            .MappingName = "qty"
            .Width = 30
            .NullText = ""
        End With

        Dim colReady As New DataGridTextBoxColumn
        With colReady
            .HeaderText = "Ready"
            .MappingName = "gereed"
            .Width = 40
            .NullText = ""
        End With

        Dim colNote As New DataGridTextBoxColumn
        With colNote
            .HeaderText = "Note"
            .MappingName = "notitie"
            .Width = 120
        End With

        With TableStyle.GridColumnStyles
            .Add(colTable)
            .Add(colCustomer)
            .Add(colDate)
            .Add(colCategory)
            .Add(colItem)
            .Add(colQty)
            .Add(colReady)
            .Add(colNote)
        End With

        ' Added once per session because UpdateFetchGrid calls this only while the grid has no
        ' styles.
        dgTableOrders.TableStyles.Add(TableStyle)

    End Sub


#End Region

#Region " Change Table selection "

    Private Sub TrackBar1_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrackBar1.ValueChanged
        ' The table number shown is the track bar value; the text "0" is what the order, print and
        ' outstanding-order actions treat as no table chosen.
        lbltable.Text = TrackBar1.Value
    End Sub

#End Region

#Region "Form Events"
    ''' <summary>
    ''' Tells the server goodbye, closes the socket, stops kiosk mode, closes the log and disposes
    ''' the form; every failure is swallowed so closing always goes on.
    ''' </summary>
    Private Sub MainForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Mono validates every text box before closing and cancels on a failure (the empty e-mail
        ' of the About tab); the device closes without validating.
        e.Cancel = False
        Try
            If MFclient.Connected = True Then
                MFclient.SendData("DISCONNECT")
            End If
            ResetSocket()
            ' LeaveBuilding is set only after the socket is closed.
            LeaveBuilding = True

        Catch ex As Exception

        Finally
            Try

                ' A new Kiosk on this form is used to stop, rather than the instance started in
                ' MainForm_Load.
                Dim MyKiosk As Kiosk = New Kiosk(Me)
                MyKiosk.Stop()
                ' Closes the log file opened when the form was created; Log calls that use
                ' LogWriter after this would fail.
                LogWriter.Close()
                Me.Dispose()
            Catch ex As Exception

            End Try
        End Try
    End Sub
#End Region

#Region "Send Request to server"

    ''' <summary>
    ''' Asks before closing a table; only OK sends CLOSE, and the server then answers TABLECLOSED or
    ''' TABLEINCOMPLETE.
    ''' </summary>
    Private Sub CloseTable(ByVal MyTable As String)
        Dim reponse As Long
        reponse = MsgBox("Do you want to close table:  " & MyTable & "?", MsgBoxStyle.OkCancel, "DigiWaiter DesktopClient")
        If reponse = MsgBoxResult.Ok Then
            MFclient.SendData("CLOSE|" & MyTable)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Stores a memo on the selected product node; it is written as notitie for each checked
    ''' quantity of that product.
    ''' </summary>
    Private Sub mnuMemo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMemo.Click
        Dim myMemo As String
        'Get the node
        Dim pItemNode As New InheritTreeNode
        Try
            ' A selected quantity node is a plain TreeNode, so this cast throws and the empty
            ' Catch ignores the click.
            pItemNode = CType(treeMenu.SelectedNode, InheritTreeNode)
            If pItemNode.ItemNode Then
                InputPanel1.Enabled = True
                myMemo = InputBox("Memo?", "DigiWaiter PDA")
                ' An empty answer keeps any memo that was already set.
                If Not myMemo = "" Then
                    pItemNode.notitie = myMemo
                End If
                InputPanel1.Enabled = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the memo context menu only while a product node is selected.
    ''' </summary>
    Private Sub treeView_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs)
        ' See if a new node has been selected.
        ' Get a reference to the new node.
        Dim pItemNode As New InheritTreeNode
        Try
            ' Selecting a plain quantity node makes this cast throw; the Catch swallows it and the
            ' previous context menu stays.
            pItemNode = CType(e.Node, InheritTreeNode)
            If pItemNode.ItemNode.Equals(True) Then
                treeMenu.ContextMenu = ContextMenu1
            Else
                treeMenu.ContextMenu = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts a new order by requesting the menu again; errors from sending are ignored.
    ''' </summary>
    Private Sub mnuNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNew.Click
        Try
            NewOrder()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the index of the first tab whose text matches MyText; with no match the loop ends
    ''' with CounterFind equal to the tab count, one past the last index.
    ''' </summary>
    Private Function FindTabControl(ByVal MyText As String) As Integer
        Dim MyTabPages As New TabControl.TabPageCollection(TabControl1)
        Dim CounterFind As Integer

        For CounterFind = 0 To MyTabPages.Count - 1
            If TabControl1.TabPages(CounterFind).Text = MyText Then
                Exit For
            End If
        Next CounterFind
        FindTabControl = CounterFind
    End Function

#Region "Settings"

    ''' <summary>
    ''' Saves the host, port and maximum table number and updates the shared HOSTNAME and PORT_NUM;
    ''' the new values are used on the next ConnectToServer.
    ''' </summary>
    Private Sub SaveSettings()
        [Global].Settings.SetValue("MaxTable", txtMaxTable.Text)
        [Global].Settings.SetValue("HostName", txtHostName.Text)

        HOSTNAME = txtHostName.Text
        [Global].Settings.SetValue("PortNumber", txtPortNum.Text)
        ' Its caller checks IsNumeric first, so this conversion gets numeric text.
        PORT_NUM = CType(txtPortNum.Text, Integer)

    End Sub
    ''' <summary>
    ''' Reads the current partnership number from PCur and then PName under the matching P key; for
    ''' PCur 2 it reads the key ending in P2.
    ''' </summary>
    Private Function GetDefaultName() As String
        Dim iCurrent As Integer = Registry.GetInt(Registry.RootKey.LocalMachine, _
        "Software\Microsoft\Windows CE Services\Partners", "PCur")
        Dim strDefault As String = Registry.GetString(Registry.RootKey.LocalMachine, _
        String.Format("{0}\P{1}", "Software\Microsoft\Windows CE Services\Partners", iCurrent), "PName")
        If strDefault = "" Then
            Return ""
        Else
            Return strDefault
        End If
    End Function

    Private Sub btnSaveSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveSettings.Click
        ' Both fields must be numeric before anything is saved, so SaveSettings can convert the
        ' port.
        If IsNumeric(txtPortNum.Text) And IsNumeric(txtMaxTable.Text) Then
            SaveSettings()
            MsgBox("Settings saved, you might need to re-connect!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "DigiWaiter PDA Client")
        Else
            MsgBox("Numbers only!")
        End If
    End Sub

#End Region

#Region "Employees"
    ''' <summary>
    ''' Fills the employee list from the employee table in assortiment.xml, the file that the menu
    ''' reply writes.
    ''' </summary>
    Private Sub LoadEmployees()
        Dim MyDs As New DataSet
        lbEmployee.Items.Clear()
        Try
            MyDs.Clear()
            MyDs.ReadXml(IOTool.GetThisDir & "\assortiment.xml")
            ' A missing employee table gives Nothing, and reading Rows from it raises the
            ' NullReferenceException caught below.
            For Each MyRow As DataRow In MyDs.Tables("employee").Rows
                ' Column 1 of each employee row is the name listed.
                lbEmployee.Items.Add(MyRow.Item(1))
            Next MyRow
        Catch e As NullReferenceException
            'In the event of Null ref, show the exception message.
            MsgBox(e.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the selected employee for later connections; the server learns the new name only when
    ''' the user reconnects, because CONNECT sends it.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim myEmp As String = CType(lbEmployee.SelectedItem, String)
        [Global].Settings.SetValue("Employee", lbEmployee.SelectedItem)
        EMPLOYEENAME = myEmp
        lblTitle.Text = EMPLOYEENAME
        MsgBox("Employee: " & myEmp & " selected, please reconnect to server..", MsgBoxStyle.Exclamation, Me.Text)
        TabControl1.SelectedIndex = FindTabControl("Menu")
    End Sub

    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        ' Reloads the employee list each time the Employees tab is selected.
        If TabControl1.SelectedIndex = FindTabControl("Employees") Then LoadEmployees()
    End Sub

    ''' <summary>
    ''' Runs on every change, including the value set in MainForm_Load, so an empty or non-numeric
    ''' box pops a warning and leaves the maximum as it was.
    ''' </summary>
    Private Sub txtMaxTable_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMaxTable.TextChanged
        If IsNumeric(txtMaxTable.Text) Then
            TrackBar1.Maximum = Integer.Parse(txtMaxTable.Text)
        Else
            MsgBox("Numbers only!")
        End If
    End Sub

    Private Sub BatteryMonitor1_PrimaryBatteryLifeNotification(ByVal sender As Object, ByVal e As System.EventArgs) Handles BatteryMonitor1.PrimaryBatteryLifeNotification
        MsgBox("Battery needs to be charged!")
    End Sub

#End Region

#Region "Black Magic"
    Private Sub txtHostName_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtHostName.GotFocus
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtHostName_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtHostName.LostFocus
        InputPanel1.Enabled = False
    End Sub

    ''' <summary>
    ''' Adds 100 per tick and closes the form once the total passes 1800000, that is after 18000
    ''' ticks, unless a matching key disabled the timer.
    ''' </summary>
    Private Sub tmrEierwekker_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrEierwekker.Tick
        Kooktijd = Kooktijd + 100
        If Kooktijd > 1800000 Then
            tmrEierwekker.Enabled = False
            MsgBox("U.n.r.e.g.i.s.t.e.r.e.d. version goto www.vendor.example to buy the full version, this program will now exit!", MsgBoxStyle.Information, "DigiWaiter Server")
            Me.Close()
        End If
        If Kooktijd > 2800000 Then
            tmrEierwekker.Enabled = False
            Me.Close()
        End If

    End Sub

#End Region

    ''' <summary>
    ''' When the timer is already off the key was accepted before, so the user confirms first; a
    ''' mismatch in that branch shows nothing. Otherwise the key is checked and a mismatch shows an
    ''' error.
    ''' </summary>
    Private Sub btnActivate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnActivate.Click
        If tmrEierwekker.Enabled = False Then
            Dim reponse As Long
            reponse = MsgBox("Full Version already activated, do you want to reactivate?", MsgBoxStyle.OkCancel, "DigiWaiter PDA Client")
            ' MsgBoxResult.Ok has the value 1, so this branch is the OK answer.
            If reponse = CType(1, Long) Then
                If Rabarber() = txtKey.Text Then WriteVCard()
            Else
                TabControl1.SelectedIndex = FindTabControl("Menu")
                Exit Sub
            End If
        Else
            If Rabarber() = txtKey.Text Then
                WriteVCard()
            Else
                Dim waar As String
                waar = "Check your name/email/prod id and Key" & Chr(13) & Chr(10) & "Error verifying key..."
                MsgBox(waar, MsgBoxStyle.Exclamation, "DigiWaiter PDA Client")

            End If
        End If

    End Sub

    ''' <summary>
    ''' Derives the expected key from the name, e-mail and product id text boxes; the same three
    ''' inputs always give the same Base64 string, which is compared with txtKey.
    ''' </summary>
    Private Function Rabarber() As String
        Dim MyKey As String = Crypto.ScrambleKey("Encoding.GetEncoding(ISO-8859-1)")
        Dim MyMD5 As New OpenNETCF.Security.Cryptography.MD5CryptoServiceProvider
        Dim MyByte As Byte()
        Dim ByteCrypt() As Byte
        Dim StringCrypt As String

        ' Hashes the scrambled fixed text with MD5 and uses the Base64 of the hash as the
        ' passphrase for the encryption below.
        MyByte = MyMD5.ComputeHash(Encoding.ASCII.GetBytes(MyKey))
        ' The three fields are joined with pipes before encryption, so changing any character
        ' changes the result.
        ByteCrypt = Crypto.Encrypt(System.Convert.ToBase64String(MyByte, 0, MyByte.Length), Encoding.ASCII.GetBytes(txtName.Text & "|" & txtEmail.Text & "|" & txtProdID.Text))
        StringCrypt = Convert.ToBase64String(ByteCrypt, 0, ByteCrypt.Length)
        Return StringCrypt
    End Function

    ''' <summary>
    ''' Encrypts each of the four text boxes and hex-encodes it, stores them in install.xml and, on
    ''' success, switches to the registered title picture.
    ''' </summary>
    Private Sub WriteVCard()
        Try
            Dim Bytes() As Byte
            Dim ByteU As New System.Text.ASCIIEncoding
            Dim HexName As String
            Dim HexemailName As String
            Dim HexProdID As String
            Dim HexKey As String

            Bytes = ByteU.GetBytes(txtName.Text)
            Bytes = Crypto.Encrypt("ASCII", Bytes)
            ' Hex text keeps the encrypted bytes valid inside an XML attribute; SetUpNoGrid
            ' reverses the hex and then the encryption.
            HexName = Crypto.ConvertToHexString(Bytes)

            Bytes = ByteU.GetBytes(txtEmail.Text)
            Bytes = Crypto.Encrypt("ASCII", Bytes)
            HexemailName = Crypto.ConvertToHexString(Bytes)

            Bytes = ByteU.GetBytes(txtProdID.Text)
            Bytes = Crypto.Encrypt("ASCII", Bytes)
            HexProdID = Crypto.ConvertToHexString(Bytes)

            Bytes = ByteU.GetBytes(txtKey.Text)
            Bytes = Crypto.Encrypt("ASCII", Bytes)
            HexKey = Crypto.ConvertToHexString(Bytes)

            ' Same install.xml path that SetUpNoGrid reads at startup.
            Dim MyXmlString As String = IOTool.GetThisDir() & "\install.xml"
            If CreateVCard(MyXmlString, HexName, HexemailName, HexProdID, HexKey) Then
                MsgBox("Full version activated!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "DigiWaiter PDA")
                Tafel1 = False
                KeukenOpen = True
                LoadTitlePic()
                TabControl1.SelectedIndex = FindTabControl("Menu")
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes a VCard root with four VAL elements, each holding a key attribute and a value
    ''' attribute; it returns False on any exception and always closes the writer.
    ''' </summary>
    Public Shared Function CreateVCard(ByVal iFileName As String, ByVal MyName As String, ByVal MyEmail As String, _
                                    ByVal MyProdID As String, ByVal MyKey As String) As Boolean
        Dim pXTWWriter As New XmlTextWriter(iFileName, System.Text.Encoding.ASCII)

        Try
            With pXTWWriter
                .WriteStartElement("VCard")

                ' The reader ignores the key attribute and goes by position, so name, e-mail,
                ' product id and key must stay in this order.
                .WriteStartElement("VAL")
                .WriteAttributeString("key", "VAL1")
                .WriteAttributeString("value", MyName)
                .WriteEndElement()

                .WriteStartElement("VAL")
                .WriteAttributeString("key", "VAL2")
                .WriteAttributeString("value", MyEmail)
                .WriteEndElement()

                .WriteStartElement("VAL")
                .WriteAttributeString("key", "VAL3")
                .WriteAttributeString("value", MyProdID)
                .WriteEndElement()

                .WriteStartElement("VAL")
                .WriteAttributeString("key", "VAL4")
                .WriteAttributeString("value", MyKey)
                .WriteEndElement()

                .WriteEndElement()
            End With
            Return True
        Catch
            Return False
        Finally
            pXTWWriter.Close()
        End Try

    End Function
    ''' <summary>
    ''' At startup, loads the saved registration fields from install.xml into the About tab and then
    ''' checks the stored key against Rabarber, which sets the timer and the flags.
    ''' </summary>
    Private Sub SetUpNoGrid()
        Dim ReadCounter As Integer
        ' Four slots, 0 to 3, one for each VAL element in file order; a fifth VAL element would
        ' overflow the array.
        Dim MyVCard(3) As String

        Dim MyXmlString As String = IOTool.GetThisDir & "\install.xml"
        If File.Exists(MyXmlString) Then
            Dim xtrTest As XmlTextReader
            xtrTest = New XmlTextReader(MyXmlString)
            xtrTest.WhitespaceHandling = WhitespaceHandling.None
            xtrTest.Normalization = False
            ' Reads element by element; only VAL elements move the counter, whatever their key
            ' attribute says.
            Do While xtrTest.Read()
                If xtrTest.NodeType = XmlNodeType.Element And xtrTest.Name = "VAL" Then

                    MyVCard(ReadCounter) = xtrTest.GetAttribute("value")
                    Dim MyDecrypt() As Byte

                    ' Reverses WriteVCard: hex text to bytes, then decryption, then ASCII text.
                    MyDecrypt = Crypto.ConvertFromHexString(MyVCard(ReadCounter))
                    MyDecrypt = Crypto.Decrypt("ASCII", MyDecrypt)


                    Dim ByteU As New System.Text.ASCIIEncoding
                    Select Case ReadCounter
                        Case 0 ' Name
                            txtName.Text = ByteU.GetString(MyDecrypt, 0, MyDecrypt.Length)
                        Case 1 ' Email
                            txtEmail.Text = ByteU.GetString(MyDecrypt, 0, MyDecrypt.Length)
                        Case 2 ' Product ID
                            txtProdID.Text = ByteU.GetString(MyDecrypt, 0, MyDecrypt.Length)
                        Case 3 ' Key
                            txtKey.Text = ByteU.GetString(MyDecrypt, 0, MyDecrypt.Length)
                    End Select
                    ReadCounter += 1
                End If
            Loop
            xtrTest.Close()
        Else
            ' Without install.xml the shutdown timer starts; the check below still runs with
            ' whatever text the boxes hold.
            tmrEierwekker.Enabled = True
            Tafel1 = True
            KeukenOpen = False
        End If

        ' Decides the final state: a matching key stops the timer and sets KeukenOpen, otherwise
        ' the timer runs.
        If Rabarber() = txtKey.Text Then
            tmrEierwekker.Enabled = False
            Tafel1 = False
            KeukenOpen = True
        Else
            Tafel1 = True
            KeukenOpen = False
            tmrEierwekker.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Opens the About tab, which holds the registration fields.
    ''' </summary>
    Private Sub mnuRegister_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRegister.Click
        TabControl1.SelectedIndex = FindTabControl("About")
    End Sub

    Private Sub txtEmail_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEmail.GotFocus
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtEmail_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEmail.LostFocus
        InputPanel1.Enabled = False
    End Sub

    Private Sub txtName_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtName.GotFocus
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtName_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtName.LostFocus
        InputPanel1.Enabled = False
    End Sub

    Private Sub txtProdID_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtProdID.GotFocus
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtProdID_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtProdID.LostFocus
        InputPanel1.Enabled = False
    End Sub

    ''' <summary>
    ''' Checks the e-mail box against the pattern below; a failure keeps focus in the box by
    ''' cancelling validation.
    ''' </summary>
    Private Sub txtEmail_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtEmail.Validating
        Dim tb As TextBox = CType(sender, TextBox)
        ' Accepts a local part of letters, digits, underscores, hyphens and dots, an @, then
        ' either a bracketed start of a numeric address or dotted labels, and ends with 2 to 4
        ' letters or 1 to 3 digits and an optional closing bracket.
        If System.Text.RegularExpressions.Regex.IsMatch(tb.Text, "^([a-zA-Z0-9_\-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([a-zA-Z0-" & ChrW(&HAD) & "9\-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$") Then
            e.Cancel = False
        Else
            MsgBox("Not a valid email address!", MsgBoxStyle.Critical, "DigiWaiter PDA")
            e.Cancel = True
        End If
    End Sub
End Class
