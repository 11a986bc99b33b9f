' Drives MainForm through the Program helper, one test per job, and checks what a user would see:
' the status text, dialogs, the selected tab, tree nodes and saved settings. Most tests start a
' Server and a Program on its port, wait for the Ready status, then change controls through Click
' and read the result back. A Peer opens a second raw connection, either to act as another waiter
' or to ask the server directly. Waits go through WaitFor, WaitForStatus and WaitForDialog because
' replies arrive off the form's thread. Three native functions let the device test observe the
' taskbar and the soft input panel.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

' One test a job of JOBS.md, each through MainForm as the program starts it, against the order
' server stand-in.
Public Class JobTests
    ''' <summary>
    ''' This is the status a normal start must reach before a test touches the form, so most tests
    ''' wait for it first.
    ''' </summary>
    Private Const Ready As String = "localhost is ready for: Jane Doe"

    ''' <summary>
    ''' Native window lookup. It returns the handle of the top-level window with the given class
    ''' name, or zero when there is none; here it finds the device taskbar.
    ''' </summary>
    <DllImport("libcoredll.so")>
    Private Shared Function FindWindow(ByVal className As String, ByVal windowName As String) As IntPtr
    End Function

    ''' <summary>
    ''' The return value is nonzero when the window was visible before the call and zero when it was
    ''' hidden, so a call with 0 (hide) also reports the earlier state.
    ''' </summary>
    <DllImport("libcoredll.so")>
    Private Shared Function ShowWindow(ByVal hwnd As IntPtr, ByVal show As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Fills a SIPINFO block whose first field must hold the block's size in bytes; the second
    ''' field then holds the panel's flags, where bit 1 means the panel is shown.
    ''' </summary>
    <DllImport("libcoredll.so")>
    Private Shared Function SipGetInfo(ByVal info As Integer()) As Boolean
    End Function

    <Fact>
    Public Sub StartConnectsAndFillsTheMenu()
        Using server As New Server(), program As New Program(server.Port)
            program.WaitForStatus(Ready)
            ' This is the root of the menu tree. Its children are categories, their children are
            ' products, and each product has one child per quantity from 1 to 4; the next three
            ' asserts check these levels in turn.
            Dim menu As TreeNode = program.Form.treeMenu.Nodes(0)
            Assert.Equal({"Drinks", "Starters", "Main courses", "Desserts"}, menu.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal({"Cola", "Coffee"}, menu.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal({"1", "2", "3", "4"}, menu.Nodes(0).Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Equal("localhost", program.Form.txtHostName.Text)
            Assert.Equal(server.Port.ToString(), program.Form.txtPortNum.Text)
            ' Program was given only the port here, and the table limit shows 20; ComposeAnOrder
            ' expects the same number as TrackBar1.Maximum.
            Assert.Equal("20", program.Form.txtMaxTable.Text)
            ' Unregistered: the trial timer runs.
            Assert.True(program.Form.tmrEierwekker.Enabled)
            Assert.NotNull(program.Form.picTitle.Image)
        End Using
    End Sub

    <Fact>
    Public Sub StartWithNoServerListening()
        ' FreePort gives a port that nothing listens on, so the connect at start fails; the dialog
        ' comes first and the error status follows it.
        Using program As New Program(Server.FreePort())
            program.WaitForDialog("Server's down. Restart server and try again.")
            program.WaitForStatus("Error - Check your (WiFi) settings!")
        End Using
    End Sub

    <Fact>
    Public Sub StartWithNoServerNameOffersTheSettings()
        ' The extra pair sets the HostName key to an empty string, so instead of connecting the
        ' program asks for a server name, and the Settings tab is then expected to be selected.
        Using program As New Program(Server.FreePort(), "HostName", "")
            program.WaitForDialog("Would you like to set the servername (hostname)?")
            Program.WaitFor(Function() program.Form.TabControl1.SelectedTab Is program.Form.tabSettings, "the Settings tab")
        End Using
    End Sub

    <Fact>
    Public Sub ConnectAgainAndARefusedEmployee()
        Using server As New Server(), program As New Program(server.Port), other As New Peer(server.Port)
            program.WaitForStatus(Ready)
            ' Another takes Jane Doe once Connect's DISCONNECT has freed the name.
            program.Form.BeginInvoke(New MethodInvoker(AddressOf program.Form.mnuConnect.PerformClick))
            ' Each try sends CONNECT and reads exactly one reply. Going by OrderServer's Handle,
            ' the answer is REFUSE while the program's connection still holds the name, and JOIN
            ' once DISCONNECT has set it to Nothing.
            Program.WaitFor(Function()
                                other.Send("CONNECT|Jane Doe")
                                Return other.Receive() = "JOIN"
                            End Function, "Jane Doe freed")
            ' The program's own CONNECT now meets a name held by the peer, so it is refused and
            ' the user is sent to the Employees tab to pick someone else.
            program.WaitForStatus("Employee's already connected!")
            Program.WaitFor(Function() program.Form.TabControl1.SelectedTab Is program.Form.tabEmployees, "the Employees tab")
            Assert.True(program.MadeOnFormThread(program.Form.tabEmployees))
            Assert.Equal(3, program.Form.lbEmployee.Items.Count)
            ' Releasing the name on the peer's side lets the second Connect succeed and reach
            ' Ready again.
            other.Send("DISCONNECT")
            program.Click(Sub() program.Form.mnuConnect.PerformClick())
            program.WaitForStatus(Ready)
        End Using
    End Sub

    <Fact>
    Public Sub NewFetchesTheMenuAgain()
        Using server As New Server(), program As New Program(server.Port)
            program.WaitForStatus(Ready)
            ' Removing the first category leaves three. A count of 4 afterwards, not 7, shows that
            ' mnuNew rebuilds the menu rather than adding to what is left.
            program.Click(Sub() program.Form.treeMenu.Nodes(0).Nodes(0).Remove())
            program.Click(Sub() program.Form.mnuNew.PerformClick())
            Program.WaitFor(Function() program.Form.treeMenu.Nodes(0).Nodes.Count = 4, "the menu filled again")
            Assert.Equal("Drinks", program.Form.treeMenu.Nodes(0).Nodes(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ComposeAnOrder()
        Using server As New Server(), program As New Program(server.Port)
            program.WaitForStatus(Ready)
            Dim drinks As TreeNode = program.Form.treeMenu.Nodes(0).Nodes(0)
            Dim cola As InheritTreeNode = CType(drinks.Nodes(0), InheritTreeNode)
            ' Picks table 5; the label follows the slider's value.
            program.Click(Sub() program.Form.TrackBar1.Value = 5)
            Assert.Equal("5", program.Form.lbltable.Text)
            Assert.Equal(20, program.Form.TrackBar1.Maximum)
            ' One quantity a product; a category or product can't be checked.
            program.Click(Sub() Program.UserChecks(cola.Nodes(1)))
            program.Click(Sub() Program.UserChecks(cola.Nodes(2)))
            ' Nodes(1) and Nodes(2) are quantities 2 and 3, and checking the later one clears the
            ' earlier one.
            Assert.False(cola.Nodes(1).Checked)
            Assert.True(cola.Nodes(2).Checked)
            program.Click(Sub() Program.UserChecks(cola))
            program.Click(Sub() Program.UserChecks(drinks))
            Assert.False(cola.Checked)
            Assert.False(drinks.Checked)
            ' Typed supplies the answer to the next text prompt, here the Memo? question; the
            ' asserts below expect it to be stored in the product node's notitie field.
            program.Typed = "no ice"
            program.Click(Sub()
                              program.Form.treeMenu.SelectedNode = cola
                              program.Form.mnuMemo.PerformClick()
                          End Sub)
            Assert.True(program.Said("Memo?"))
            Assert.Equal("no ice", cola.notitie)
        End Using
    End Sub

    <Fact>
    Public Sub SendTheOrder()
        Using server As New Server(), program As New Program(server.Port)
            program.WaitForStatus(Ready)
            ' With the slider still at its start no table is chosen, so the order is refused
            ' before any items are looked at. After table 5 is picked, the second refusal also
            ' shows in the status line.
            program.PressOrderButton()
            Assert.True(program.Said("Please select a table first!"))
            program.Click(Sub() program.Form.TrackBar1.Value = 5)
            program.PressOrderButton()
            Assert.True(program.Said("No items selected?"))
            Assert.Equal("No items selected?", program.Status)
            program.Order(5)
            program.WaitForDialog("Order's processed on: localhost")
            ' The sent XML is also written to order.xml in the program's folder, using capitalised
            ' element names such as Item.
            Assert.Contains("<Item>Cola</Item>", File.ReadAllText(Path.Combine(program.Folder, "order.xml")))
            Using other As New Peer(server.Port)
                ' A separate connection asks the server for the table. OrderServer's REQTABLE
                ' rebuilds each order under lower-case names, which is why this assert looks for
                ' item while the file has Item.
                other.Send("REQTABLE|5")
                Assert.Contains("<item>Cola</item>", other.Receive())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OutstandingOrdersOfATable()
        Using server As New Server(), program As New Program(server.Port)
            program.WaitForStatus(Ready)
            program.Order(5)
            program.Click(Sub() program.Form.mnuLopendeOrders.PerformClick())
            program.WaitForStatus("Outstanding orders fetched for table: 5")
            Program.WaitFor(Function() program.Form.TabControl1.SelectedTab Is program.Form.tabOrders, "the Orders tab")
            ' The grid must be created on the form's thread even though the reply that fills it is
            ' read elsewhere.
            Assert.True(program.MadeOnFormThread(program.Form.dgTableOrders))
            Dim rows As DataTable = CType(program.Form.dgTableOrders.DataSource, DataTable)
            Assert.Equal("Cola", rows.Rows.Cast(Of DataRow).Single()("item"))
            ' The order for table 5 was for quantity 2 of Cola, and the row values are compared as
            ' text.
            Assert.Equal("2", rows.Rows(0)("qty"))
            program.Click(Sub()
                              program.Form.TrackBar1.Value = 7
                              program.Form.mnuLopendeOrders.PerformClick()
                          End Sub)
            ' Table 7 has no orders, so the server's EMPTYTABLE reply becomes this status and no
            ' grid is filled.
            program.WaitForStatus("No outstanding orders for table: 7")
        End Using
    End Sub

    <Fact>
    Public Sub PrintAndCloseTheTable()
        Using server As New Server(), program As New Program(server.Port)
            program.WaitForStatus(Ready)
            program.Order(5)
            program.Click(Sub() program.Form.mnuPrint.PerformClick())
            program.WaitForStatus("Table: 5 has been closed!")
            ' The expected question has two spaces before the table number, so a change to the
            ' program's wording or spacing breaks this assert.
            Assert.True(program.Said("Do you want to close table:  5?"))
            ' The server writes the invoice lines to its console, and Wrote checks that output.
            Assert.True(server.Wrote("Invoice for table 5"))
            ' The table was closed by the confirmed question, so a second PRINT meets the
            ' NOTHINGTOPRINT case.
            program.Click(Sub() program.Form.mnuPrint.PerformClick())
            program.WaitForStatus("There's nothing to print for table: 5")
        End Using
    End Sub

    <Fact>
    Public Sub ChatWithTheOtherWaiters()
        Using server As New Server(), program As New Program(server.Port), other As New Peer(server.Port)
            program.WaitForStatus(Ready)
            ' The peer must CONNECT with a name first. OrderServer's SendToAll skips connections
            ' whose name is still Nothing, so without this step the chat would never reach the
            ' peer.
            other.Send("CONNECT|John Smith")
            Assert.Equal("JOIN", other.Receive())
            program.Click(Sub()
                              program.Form.TabControl1.SelectedTab = program.Form.tabChat
                              program.Form.btnBroadCast.PerformClick()
                          End Sub)
            ' Broadcasting while the text box is empty adds nothing to lstStatus.
            Assert.Equal(0, program.Form.lstStatus.Items.Count)
            program.Click(Sub()
                              program.Form.txtBroadCast.Text = "table 5 wants the bill"
                              program.Form.btnBroadCast.PerformClick()
                          End Sub)
            ' The sender sees its own line with its name in front. The server puts the same prefix
            ' on the copy it sends to everyone else and sends no copy back to the sender.
            Assert.Equal("Jane Doe: table 5 wants the bill", program.Form.lstStatus.Items(0))
            Assert.Equal("CHAT|Jane Doe: table 5 wants the bill", other.Receive())
            other.Send("CHAT|on my way")
            ' Received chat appears in the status text followed by a line break; lstStatus items
            ' carry no such break.
            program.WaitForStatus("John Smith: on my way" & vbCrLf)
            ' Type enters a console line on the server, and OrderServer relays each such line as
            ' BROAD to every named connection. The program shows it under ServerMessage and as the
            ' second lstStatus item.
            server.Type("Kitchen closes at ten")
            program.WaitForStatus("ServerMessage: Kitchen closes at ten" & vbCrLf)
            Assert.Equal("Kitchen closes at ten", program.Form.lstStatus.Items(1))
        End Using
    End Sub

    <Fact>
    Public Sub ChooseTheEmployee()
        Using server As New Server(), program As New Program(server.Port)
            program.WaitForStatus(Ready)
            program.Click(Sub() program.Form.TabControl1.SelectedTab = program.Form.tabEmployees)
            ' The list holds three fixed employees, in this order.
            Assert.Equal({"Jane Doe", "John Smith", "Maria Garcia"}, program.Form.lbEmployee.Items.Cast(Of String))
            program.Click(Sub()
                              program.Form.lbEmployee.SelectedItem = "Maria Garcia"
                              program.Form.btnSave.PerformClick()
                          End Sub)
            Assert.True(program.Said("Employee: Maria Garcia selected, please reconnect to server.."))
            Assert.Equal("Maria Garcia", program.Form.lblTitle.Text)
            ' A new Settings loads settings.xml again from disk, so this assert proves the choice
            ' was written to the file and not just kept in memory.
            Assert.Equal("Maria Garcia", New Settings().GetString(SettingKeys.Employee))
        End Using
    End Sub

    <Fact>
    Public Sub SaveTheSettings()
        Using server As New Server(), program As New Program(server.Port)
            program.WaitForStatus(Ready)
            program.Click(Sub()
                              program.Form.TabControl1.SelectedTab = program.Form.tabSettings
                              ' The dialog comes from setting the text alone; no save click is
                              ' needed.
                              program.Form.txtMaxTable.Text = "12x"
                          End Sub)
            Assert.True(program.Said("Numbers only!"))
            ' Letters are not saved, so the next start can read the settings.
            program.Click(Sub()
                              program.Form.txtPortNum.Text = "10300x"
                              program.Form.btnSaveSettings.PerformClick()
                          End Sub)
            ' The second dialog comes from the letter in the port when saving. The reads that
            ' follow show that nothing was written: neither the bad port nor the table limit.
            Assert.Equal(2, program.Dialogs.Count(Function(d) d = "Numbers only!"))
            Assert.Equal("20", New Settings().GetString(SettingKeys.MaxTable))
            Assert.Equal(server.Port.ToString(), New Settings().GetString(SettingKeys.PortNumber))
            program.Click(Sub()
                              program.Form.txtMaxTable.Text = "12"
                              program.Form.txtHostName.Text = "127.0.0.1"
                              program.Form.txtPortNum.Text = "10300"
                              program.Form.btnSaveSettings.PerformClick()
                          End Sub)
            ' A saved table limit of 12 becomes the slider's maximum at once.
            Assert.Equal(12, program.Form.TrackBar1.Maximum)
            Assert.True(program.Said("Settings saved, you might need to re-connect!"))
            ' A fresh Settings reads the file again, as the next start would.
            Dim restarted As New Settings()
            Assert.Equal("12", restarted.GetString(SettingKeys.MaxTable))
            Assert.Equal("127.0.0.1", restarted.GetString(SettingKeys.HostName))
            Assert.Equal("10300", restarted.GetString(SettingKeys.PortNumber))
        End Using
    End Sub

    <Fact>
    Public Sub RegisterWithAWrongKeyOrEmail()
        Using server As New Server(), program As New Program(server.Port)
            program.WaitForStatus(Ready)
            program.Click(Sub()
                              program.Form.mnuRegister.PerformClick()
                              program.Form.txtName.Text = "Ann Smith"
                              program.Form.txtEmail.Text = "ann@example.com"
                              program.Form.txtProdID.Text = "DW-1"
                              program.Form.txtKey.Text = "not the key"
                              program.Form.btnActivate.PerformClick()
                          End Sub)
            Assert.True(program.Said("Check your name/email/prod id and Key" & vbCrLf & "Error verifying key..."))
            Assert.True(program.Form.tmrEierwekker.Enabled)
            Assert.False(File.Exists(Path.Combine(program.Folder, "install.xml")))
            program.Click(Sub()
                              ' The email check runs when the box loses focus, so focus goes into
                              ' the box first and is then moved to the name box.
                              program.Form.txtEmail.Focus()
                              program.Form.txtEmail.Text = "ann.example.com"
                              program.Form.txtName.Focus()
                          End Sub)
            program.WaitForDialog("Not a valid email address!")
            ' The trial time is up.
            program.Form.Kooktijd = 1800000
            ' The trial timer is still enabled because registration failed, and it is expected to
            ' end the program with the notice below.
            Program.WaitFor(Function() program.Ended, "the unregistered version to end")
            Assert.True(program.Said("U.n.r.e.g.i.s.t.e.r.e.d. version goto www.vendor.example to buy the full version, this program will now exit!"))
        End Using
    End Sub

    <Fact>
    Public Sub ExitWithThePassword()
        Using server As New Server(), program As New Program(server.Port)
            program.WaitForStatus(Ready)
            ' Typed answers the password prompt. A wrong guess leaves the program running, so the
            ' exit menu can be tried a second time.
            program.Typed = "guess"
            program.Click(Sub() program.Form.mnuExit.PerformClick())
            Assert.True(program.Said("Password please:"))
            Assert.True(program.Said("Sorry, wrong password!"))
            Assert.False(program.Ended)
            program.Typed = "s"
            program.Click(Sub() program.Form.mnuExit.PerformClick())
            Program.WaitFor(Function() program.Ended, "the program to end")
            Assert.True(program.Said("Password accepted!"))
            ' DISCONNECT freed the employee's name.
            Using other As New Peer(server.Port)
                ' JOIN rather than REFUSE for the same name shows that the server no longer links
                ' that name to the closed program.
                other.Send("CONNECT|Jane Doe")
                Assert.Equal("JOIN", other.Receive())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ServerNotices()
        ' Port 0 lets the system pick a free port. The test then plays the server itself over the
        ' single connection it accepts.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim console As New StringWriter, original As TextWriter = System.Console.Out
        Using program As New Program(CType(listener.LocalEndpoint, IPEndPoint).Port), server As New Peer(listener.AcceptTcpClient())
            ' The first message after connecting must be CONNECT with the configured employee.
            Assert.Equal("CONNECT|Jane Doe", server.Receive())
            ' Console output is captured only from here on, because the program is expected to
            ' write OK to the console in answer to RUOK?.
            System.Console.SetOut(console)
            server.Send("RUOK?")
            Program.WaitFor(Function() console.ToString().Contains("OK"), "OK on the console")
            ' Each notice is sent and its status awaited before the next, so the statuses are
            ' checked in this order. QUIT comes last and leaves the menu tree disabled, which the
            ' assert after the loop checks.
            For Each notice As String() In {
                    ({"ILLEGALSTRING", "Minor problem connecting to: localhost , please try again!"}),
                    ({"ERRORUPDATE", "Error updating order!"}),
                    ({"TRYAGAIN", "Employee's removed on server, please try again!"}),
                    ({"TABLEINCOMPLETE|3", "Not all items are picked for table 3"}),
                    ({"QUIT", "localhost is  down, please try again later"})}
                server.Send(notice(0))
                program.WaitForStatus(notice(1))
            Next
            Assert.False(program.Form.treeMenu.Enabled)
            ' None of these notices may open a dialog; they only change the status.
            Assert.Empty(program.Dialogs)
        End Using
        ' Restores the console writer that SetOut replaced.
        System.Console.SetOut(original)
        listener.Stop()
    End Sub

    <Fact>
    Public Sub BatteryWarning()
        Dim battery As String = Path.GetTempFileName()
        ' Level reads this file each second, so 50 shows as 50% in BatteryLife1. The drop to 29
        ' must cross the trigger the program sets, because BatteryMonitor's Tick raises the event
        ' only when the level goes from at or above the trigger to below it.
        File.WriteAllText(battery, "50")
        Environment.SetEnvironmentVariable("DIGIWAITER_BATTERY_FILE", battery)
        Try
            Using server As New Server(), program As New Program(server.Port)
                program.WaitForStatus(Ready)
                Assert.Equal("50%", program.Form.BatteryLife1.Text)
                File.WriteAllText(battery, "29")
                program.WaitForDialog("Battery needs to be charged!")
            End Using
        Finally
            ' Clearing the variable sends later tests back to the default battery path.
            Environment.SetEnvironmentVariable("DIGIWAITER_BATTERY_FILE", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub DeviceKioskInputPanelAndBacklight()
        Dim taskbar As IntPtr = FindWindow("HHTaskBar", Nothing)
        ' The value is deleted first (the False argument means no error if it is absent), so the
        ' 900 read at the end can only have been written by the program during this run.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("ControlPanel\Backlight").DeleteValue("BatteryTimeout", False)
        Using server As New Server(), program As New Program(server.Port)
            program.WaitForStatus(Ready)
            ' Hidden by Kiosk: hiding it again finds it hidden.
            Assert.Equal(IntPtr.Zero, ShowWindow(taskbar, 0))
            Dim sip As Button = program.Form.Controls.OfType(Of Button)().Single(Function(b) b.Text = "SIP")
            ' Index 0 in Controls is the front of the z-order, so the SIP button sits above every
            ' other control.
            Assert.Equal(0, program.Form.Controls.GetChildIndex(sip))
            Dim info(11) As Integer
            ' info holds 12 Integers, which is 48 bytes, and SipGetInfo expects that size in the
            ' first field; info(1) then holds the flags.
            info(0) = 48
            program.Click(Sub() sip.PerformClick())
            SipGetInfo(info)
            ' The first click raises the panel (flag 1), and the second click lowers it again (0).
            Assert.Equal(1, info(1))
            program.Click(Sub() sip.PerformClick())
            SipGetInfo(info)
            Assert.Equal(0, info(1))
            program.Click(Sub()
                              program.Form.TabControl1.SelectedTab = program.Form.tabSettings
                              program.Form.txtHostName.Focus()
                          End Sub)
            ' The input panel is up while the host name box has focus, and it goes down when focus
            ' moves to the port box.
            Assert.True(program.Form.InputPanel1.Enabled)
            program.Click(Sub() program.Form.txtPortNum.Focus())
            Assert.False(program.Form.InputPanel1.Enabled)
            Dim backlight As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("ControlPanel\Backlight")
            Assert.Equal(900, backlight.GetValue("BatteryTimeout"))
        End Using
        ' Restored when the program closes: hiding it now finds it shown.
        Assert.NotEqual(IntPtr.Zero, ShowWindow(taskbar, 0))
        ' Shows the taskbar again, undoing the hide done on the line above.
        ShowWindow(taskbar, 1)
    End Sub
End Class
