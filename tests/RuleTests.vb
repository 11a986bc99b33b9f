' Checks the rules the program's jobs rest on: the terminator test, splitting a TCP stream into
' whole messages, settings defaults and how they persist, and encryption round trips. The
' connection test starts a loopback listener and puts its port into [Global] before a
' UserConnection is made; a Peer on the accepted socket plays the server. The settings test makes
' an empty temporary folder the current directory so that new Settings objects start from
' defaults. The tests share process-wide state such as [Global] and the current directory, and the
' assembly turns off parallel test runs.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

' The rules that the jobs rest on.
Public Class RuleTests
    <Fact>
    Public Sub CheckForTerminatorAcceptsOnlyAWholeMessage()
        Assert.True(Network.CheckForTerminator(Encoding.ASCII.GetBytes("JOIN<data_end>")))
        Assert.True(Network.CheckForTerminator(Encoding.ASCII.GetBytes("<data_end>")))
        Assert.False(Network.CheckForTerminator(Encoding.ASCII.GetBytes("CHAT|hi<data_e")))
        ' A terminator followed by more data fails, so the terminator must end the buffer, not
        ' merely appear in it.
        Assert.False(Network.CheckForTerminator(Encoding.ASCII.GetBytes("JOIN<data_end>CHAT|hi")))
        Assert.False(Network.CheckForTerminator(Encoding.ASCII.GetBytes("end>")))
    End Sub

    <Fact>
    Public Sub ConnectionRaisesOneLineAWholeMessage()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' UserConnection takes its host and port from [Global], so these must be set before it is
        ' constructed.
        [Global].HOSTNAME = "localhost"
        [Global].PORT_NUM = CType(listener.LocalEndpoint, IPEndPoint).Port
        [Global].LeaveBuilding = False
        Dim lines As New List(Of String)
        Dim connection As New UserConnection()
        AddHandler connection.LineReceived, Sub(sender, data)
                                                SyncLock lines
                                                    lines.Add(data)
                                                End SyncLock
                                            End Sub
        Using server As New Peer(listener.AcceptTcpClient())
            ' The message is split over three writes, with one split inside the terminator, so
            ' exactly one line should appear only after "end>" arrives.
            server.Send("CHAT|John Smith: tab", ended:=False)
            server.Send("le 5 is ready<data_", ended:=False)
            server.Send("end>", ended:=False)
            Program.WaitFor(Function() lines.Count = 1, "one line")
            server.Send("BROAD|Kitchen closes")
            Program.WaitFor(Function() lines.Count = 2, "a second line")
            ' Two messages that arrive together.
            server.Send("ORDERACCEPTED<data_end>CHAT|John Smith: ok")
            ' Two messages read in one chunk must raise two events, in the order they were sent.
            Program.WaitFor(Function() lines.Count = 4, "two more lines")
            Assert.Equal({"CHAT|John Smith: table 5 is ready", "BROAD|Kitchen closes", "ORDERACCEPTED", "CHAT|John Smith: ok"}, lines)
        End Using
        connection.Close()
        listener.Stop()
    End Sub

    <Fact>
    Public Sub SettingsTakeDefaultsAndHoldAfterARestart()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "dw" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Directory.SetCurrentDirectory(folder)
        ' No settings.xml exists in the new folder, so every key returns its default.
        Dim settings As New Settings()
        Assert.Equal("10200", settings.GetString(SettingKeys.PortNumber))
        Assert.Equal("", settings.GetString(SettingKeys.HostName))
        Assert.Equal("Jane Doe", settings.GetString(SettingKeys.Employee))
        Assert.Equal("20", settings.GetString(SettingKeys.MaxTable))
        settings.SetValue(SettingKeys.HostName, "kitchen")
        settings.SetValue(SettingKeys.MaxTable, "8")
        ' A second Settings object reads what the first one saved, as after a restart; PortNumber
        ' was never set and keeps its default.
        Dim restarted As New Settings()
        Assert.Equal("kitchen", restarted.GetString(SettingKeys.HostName))
        Assert.Equal("8", restarted.GetString(SettingKeys.MaxTable))
        Assert.Equal("10200", restarted.GetString(SettingKeys.PortNumber))
    End Sub

    <Fact>
    Public Sub CryptoGivesBackTheDataForTheSamePassphraseOnly()
        Dim order As Byte() = Encoding.ASCII.GetBytes("<Table><Order><Tafel>5</Tafel></Order></Table>")
        Dim encrypted As Byte() = Crypto.Encrypt("YOUR-PASSPHRASE-HERE", order)
        ' The 46-byte order must come back padded to a multiple of 8 bytes, so at least 48.
        Assert.Equal(0, encrypted.Length Mod 8)
        Assert.NotEqual(order, encrypted.Take(order.Length))
        Assert.Equal(order, Crypto.Decrypt("YOUR-PASSPHRASE-HERE", encrypted))
        ' A wrong passphrase must throw rather than return bytes, and Assert.Throws requires that
        ' exact exception type.
        Assert.Throws(Of SystemException)(Function() Crypto.Decrypt("another passphrase", encrypted))
    End Sub
End Class
