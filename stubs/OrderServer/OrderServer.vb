' Stand-in for the restaurant's order server that DigiWaiterPDA talks to, which is not to be had.
' Usage: OrderServer [port] (default 10200); it listens on 127.0.0.1. Messages are ASCII
' "COMMAND|argument" ended by <data_end>. The menu is read from menu.xml beside the program; the
' outstanding orders are kept in memory per table. Each line typed on the console is broadcast
' (BROAD) to every waiter; when the console's input ends, every waiter gets QUIT and the server stops.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq

Module OrderServer
    Const Terminator As String = "<data_end>"

    ' The employee of each connection, Nothing until CONNECT.
    Private ReadOnly Waiters As New Dictionary(Of TcpClient, String)
    ' The outstanding Order elements of each table.
    Private ReadOnly Tables As New Dictionary(Of String, List(Of XElement))
    Private ReadOnly Gate As New Object
    Private MenuText As String

    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 10200)
        MenuText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "menu.xml"))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Order server listening on 127.0.0.1:" & port)
        Dim acceptor As New Thread(Sub() Accept(listener)) With {.IsBackground = True}
        acceptor.Start()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            SendToAll(Nothing, "BROAD|" & line)
            line = Console.ReadLine()
        End While
        SendToAll(Nothing, "QUIT")
        listener.Stop()
    End Sub

    Private Sub Accept(ByVal listener As TcpListener)
        Try
            While True
                Dim client As TcpClient = listener.AcceptTcpClient()
                SyncLock Gate
                    Waiters(client) = Nothing
                End SyncLock
                Dim reader As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                reader.Start()
            End While
        Catch ex As SocketException
            ' The listener was stopped.
        End Try
    End Sub

    ' Reads the connection's messages until it closes, then frees its employee's name.
    Private Sub Serve(ByVal client As TcpClient)
        Dim received As New StringBuilder
        Dim buffer(4095) As Byte
        Try
            Dim stream As NetworkStream = client.GetStream()
            Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
            While count > 0
                received.Append(Encoding.ASCII.GetString(buffer, 0, count))
                Dim ending As Integer = received.ToString().IndexOf(Terminator)
                While ending >= 0
                    Dim message As String = received.ToString(0, ending)
                    received.Remove(0, ending + Terminator.Length)
                    Dim reply As String = Handle(client, message)
                    If reply IsNot Nothing Then Send(client, reply)
                    ending = received.ToString().IndexOf(Terminator)
                End While
                count = stream.Read(buffer, 0, buffer.Length)
            End While
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
        SyncLock Gate
            Waiters.Remove(client)
        End SyncLock
        client.Close()
    End Sub

    ' Does what the message asks and returns the reply to the sender, or Nothing.
    Private Function Handle(ByVal client As TcpClient, ByVal message As String) As String
        Dim bar As Integer = message.IndexOf("|"c)
        Dim command As String = If(bar < 0, message, message.Substring(0, bar))
        Dim argument As String = If(bar < 0, "", message.Substring(bar + 1))
        SyncLock Gate
            Select Case command
                Case "CONNECT"
                    For Each pair As KeyValuePair(Of TcpClient, String) In Waiters
                        If pair.Key IsNot client AndAlso pair.Value = argument Then Return "REFUSE"
                    Next
                    Waiters(client) = argument
                    Console.WriteLine(argument & " connected")
                    Return "JOIN"
                Case "DISCONNECT"
                    Waiters(client) = Nothing
                    Return Nothing
                Case "REQMENU"
                    Return "REQMENU|" & MenuText
                Case "ORDER"
                    Return KeepOrder(argument)
                Case "REQTABLE"
                    If Not Tables.ContainsKey(argument) Then Return "EMPTYTABLE|" & argument
                    Dim rows As New XElement("Orders")
                    For Each order As XElement In Tables(argument)
                        rows.Add(New XElement("Order",
                            New XElement("table", argument),
                            New XElement("klant", ""),
                            New XElement("datum", CStr(order.Element("DATUM"))),
                            New XElement("type", CStr(order.Element("Type"))),
                            New XElement("item", CStr(order.Element("Item"))),
                            New XElement("qty", CStr(order.Element("QTY"))),
                            New XElement("gereed", "No"),
                            New XElement("notitie", CStr(order.Element("notitie")))))
                    Next
                    Return "REQTABLE|" & rows.ToString()
                Case "PRINT"
                    If Not Tables.ContainsKey(argument) Then Return "NOTHINGTOPRINT|" & argument
                    Console.WriteLine("Invoice for table " & argument)
                    For Each order As XElement In Tables(argument)
                        Console.WriteLine("  " & CStr(order.Element("QTY")) & " x " & CStr(order.Element("Item")) &
                                          " (" & CStr(order.Element("artikelnummer")) & ") " & CStr(order.Element("notitie")))
                    Next
                    Return "ORDERPRINTED|" & argument
                Case "CLOSE"
                    Tables.Remove(argument)
                    Return "TABLECLOSED|" & argument
                Case "CHAT"
                    SendToAll(client, "CHAT|" & Waiters(client) & ": " & argument)
                    Return Nothing
                Case Else
                    Return "ILLEGALSTRING"
            End Select
        End SyncLock
    End Function

    ' Keeps each Order element of the XML under its table (Tafel).
    Private Function KeepOrder(ByVal xml As String) As String
        Dim orders As List(Of XElement)
        Try
            orders = XDocument.Parse(xml).Root.Elements("Order").ToList()
        Catch ex As Xml.XmlException
            Return "ERRORUPDATE"
        End Try
        If orders.Count = 0 OrElse orders.Any(Function(o) String.IsNullOrEmpty(CStr(o.Element("Tafel")))) Then Return "ERRORUPDATE"
        For Each order As XElement In orders
            Dim table As String = CStr(order.Element("Tafel"))
            If Not Tables.ContainsKey(table) Then Tables(table) = New List(Of XElement)
            Tables(table).Add(order)
        Next
        Return "ORDERACCEPTED"
    End Function

    ' Sends to every connected waiter but the one given.
    Private Sub SendToAll(ByVal except As TcpClient, ByVal message As String)
        SyncLock Gate
            For Each pair As KeyValuePair(Of TcpClient, String) In Waiters
                If pair.Key IsNot except AndAlso pair.Value IsNot Nothing Then Send(pair.Key, message)
            Next
        End SyncLock
    End Sub

    Private Sub Send(ByVal client As TcpClient, ByVal message As String)
        Try
            Dim bytes As Byte() = Encoding.ASCII.GetBytes(message & Terminator)
            client.GetStream().Write(bytes, 0, bytes.Length)
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
    End Sub
End Module
