Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program as its Sub Main does, Application.Run(New MainForm) on a UI thread of its
''' own, in a new program folder whose settings.xml points at the given port. Answers each dialog
''' that the program opens (the button given by Answer, or Typed into an InputBox) and records
''' its text.
''' </summary>
Friend NotInheritable Class Program
    Implements IDisposable
    Public Form As MainForm
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "dw" & Guid.NewGuid().ToString("N"))
    Public Typed As String = ""
    Public Answer As Integer
    Private ReadOnly _said As New List(Of String)
    Private ReadOnly _ui As Thread
    Private _stop As Boolean
    Private _shown As Boolean

    ' Settings are key, value pairs that replace the test's defaults.
    Public Sub New(ByVal port As Integer, ParamArray settings As String())
        Dim values As New Dictionary(Of String, String) From {{"HostName", "localhost"}, {"PortNumber", port.ToString()}, {"Sleepsetting", "100"}}
        For index As Integer = 0 To settings.Length - 1 Step 2
            values(settings(index)) = settings(index + 1)
        Next
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "settings.xml"), "<Settings>" &
            String.Concat(values.Select(Function(p) "<Setting key=""" & p.Key & """ value=""" & p.Value & """ />")) & "</Settings>")
        Directory.SetCurrentDirectory(Folder)
        ' What a new process starts with.
        [Global].Settings = New Settings()
        [Global].LeaveBuilding = False
        Dim answerer As New Thread(AddressOf AnswerDialogs) With {.IsBackground = True}
        answerer.Start()
        Dim created As New ManualResetEvent(False)
        _ui = New Thread(Sub()
                             Form = New MainForm()
                             AddHandler Form.Shown, Sub() _shown = True
                             created.Set()
                             Application.Run(Form)
                         End Sub) With {.IsBackground = True}
        _ui.SetApartmentState(ApartmentState.STA)
        _ui.Start()
        created.WaitOne()
    End Sub

    Public ReadOnly Property Status As String
        Get
            Return Form.lblStatus.Text
        End Get
    End Property

    Public ReadOnly Property Ended As Boolean
        Get
            Return Not _ui.IsAlive
        End Get
    End Property

    ' Runs the action on the form's thread, as a click does.
    Public Sub Click(ByVal action As Action)
        Form.Invoke(action)
    End Sub

    ' True when the control's window was made on the form's thread, the one that paints it.
    Public Function MadeOnFormThread(ByVal control As Control) As Boolean
        Return CBool(Form.Invoke(New Func(Of Boolean)(Function() Not control.InvokeRequired)))
    End Function

    ' What the tree view does when the user clicks a node's check box.
    Public Shared Sub UserChecks(ByVal node As TreeNode)
        GetType(TreeNode).GetField("check_reason", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(node, TreeViewAction.ByMouse)
        node.Checked = True
    End Sub

    ' What the toolbar does when its order button is clicked.
    Public Sub PressOrderButton()
        Click(Sub() GetType(ToolBar).GetMethod("OnButtonClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form.ToolBar1, {New ToolBarButtonClickEventArgs(Form.tbOrder)}))
    End Sub

    ' Orders two of the first product for the table with the order button, and waits until the
    ' server has accepted it.
    Public Sub Order(ByVal table As Integer)
        Click(Sub()
                  Form.TrackBar1.Value = table
                  UserChecks(Form.treeMenu.Nodes(0).Nodes(0).Nodes(0).Nodes(1))
              End Sub)
        PressOrderButton()
        WaitForStatus("Order's processed on: localhost")
        WaitFor(Function() Form.tbOrder.Enabled, "the buttons enabled again")
    End Sub

    Public ReadOnly Property Dialogs As String()
        Get
            SyncLock _said
                Return _said.ToArray()
            End SyncLock
        End Get
    End Property

    Public Function Said(ByVal text As String) As Boolean
        Return Dialogs.Contains(text)
    End Function

    Public Sub WaitForStatus(ByVal text As String)
        WaitFor(Function() Status = text, "status """ & text & """, not """ & Status & """")
    End Sub

    Public Sub WaitForDialog(ByVal text As String)
        WaitFor(Function() Said(text), "dialog """ & text & """; seen: " & String.Join(" / ", Dialogs))
    End Sub

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String)
        Dim until As Date = Date.Now.AddSeconds(40)
        While Not condition()
            If Date.Now > until Then Assert.True(False, "Timed out waiting for " & what)
            Thread.Sleep(100)
        End While
    End Sub

    Private Sub AnswerDialogs()
        While Not _stop
            Thread.Sleep(200)
            Dim dialogs As New List(Of Form)
            Try
                For Each open As Form In Application.OpenForms
                    If open IsNot Form AndAlso open.Visible AndAlso open.Modal Then dialogs.Add(open)
                Next
            Catch ex As InvalidOperationException
            End Try
            For Each dialog As Form In dialogs
                Try
                    dialog.Invoke(New MethodInvoker(Sub() AnswerDialog(dialog)))
                Catch ex As Exception
                End Try
            Next
        End While
    End Sub

    Private Sub AnswerDialog(ByVal dialog As Form)
        If Not dialog.Visible OrElse dialog.DialogResult <> DialogResult.None Then Return
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", flags)
        If text IsNot Nothing Then
            SyncLock _said
                _said.Add(CStr(text.GetValue(dialog)))
            End SyncLock
            Dim buttons As Button() = CType(dialog.GetType().GetField("buttons", flags).GetValue(dialog), Button())
            buttons(Answer).PerformClick()
        Else
            SyncLock _said
                _said.Add(dialog.Controls.OfType(Of Label)().First().Text)
            End SyncLock
            dialog.Controls.OfType(Of TextBox)().First().Text = Typed
            dialog.DialogResult = DialogResult.OK
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _ui.IsAlive Then
            ' Closed once started, as a user can.
            WaitFor(Function() _shown OrElse Ended, "the program to have started")
            Try
                Form.BeginInvoke(New MethodInvoker(AddressOf Form.Close))
            Catch ex As Exception
            End Try
            If Not _ui.Join(20000) Then
                ' A program left running would take the X events of the next one.
                Form.BeginInvoke(New MethodInvoker(AddressOf Application.ExitThread))
                _ui.Join(20000)
            End If
        End If
        _stop = True
    End Sub
End Class

''' <summary>The order server stand-in, started on a free port of 127.0.0.1.</summary>
Friend NotInheritable Class Server
    Implements IDisposable
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly Output As New StringBuilder
    Private ReadOnly _process As Process

    Public Sub New()
        Dim folder As String = Path.GetDirectoryName(GetType(Server).Assembly.Location)
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(folder, "OrderServer.exe") & """ " & Port) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        _process = Process.Start(start)
        AddHandler _process.OutputDataReceived, Sub(sender, e)
                                                    SyncLock Output
                                                        Output.AppendLine(e.Data)
                                                    End SyncLock
                                                End Sub
        _process.BeginOutputReadLine()
        Program.WaitFor(Function() Wrote("listening"), "the order server")
    End Sub

    Public Function Wrote(ByVal text As String) As Boolean
        SyncLock Output
            Return Output.ToString().Contains(text)
        End SyncLock
    End Function

    ' A line typed on the server's console; Nothing ends its input.
    Public Sub Type(ByVal line As String)
        If line Is Nothing Then
            _process.StandardInput.Close()
        Else
            _process.StandardInput.WriteLine(line)
            _process.StandardInput.Flush()
        End If
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill()
    End Sub
End Class

''' <summary>One end of a connection that speaks the program's protocol: another waiter, or a server.</summary>
Friend NotInheritable Class Peer
    Implements IDisposable
    Private ReadOnly _client As TcpClient
    Private ReadOnly _received As New StringBuilder

    Public Sub New(ByVal client As TcpClient)
        _client = client
        _client.ReceiveTimeout = 40000
    End Sub

    Public Sub New(ByVal port As Integer)
        Me.New(New TcpClient("127.0.0.1", port))
    End Sub

    ' Sends the message, ended by the terminator unless told otherwise.
    Public Sub Send(ByVal message As String, Optional ByVal ended As Boolean = True)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(message & If(ended, [Global].Terminator, ""))
        _client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    ' The next whole message.
    Public Function Receive() As String
        Dim buffer(4095) As Byte
        While _received.ToString().IndexOf([Global].Terminator) < 0
            Dim count As Integer = _client.GetStream().Read(buffer, 0, buffer.Length)
            If count = 0 Then Return Nothing
            _received.Append(Encoding.ASCII.GetString(buffer, 0, count))
        End While
        Dim ending As Integer = _received.ToString().IndexOf([Global].Terminator)
        Dim message As String = _received.ToString(0, ending)
        _received.Remove(0, ending + [Global].Terminator.Length)
        Return message
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _client.Close()
    End Sub
End Class
