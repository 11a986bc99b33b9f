Imports System
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Net


Imports System.Data
Imports System.Windows.Forms


''' <summary>
''' Keeps one TCP client to the server named by HOSTNAME and PORT_NUM, opened in the constructor
''' once CheckByNameOrIP has resolved the name. A background thread started there appends incoming
''' bytes to streamRead until Network.CheckForTerminator accepts the buffer, then
''' ProcessSocketCommand strips the terminator, decodes ASCII, clears the buffer and raises
''' LineReceived. SendData and SendConChecker append "&lt;data_end&gt;" and write asynchronously,
''' with MyStreamWriterCallBack completing each write under a lock on the network stream. Failures
''' are raised as UserConnError or shown in message boxes, and Close stops the reader before
''' releasing the client.
''' </summary>
Public Class UserConnection

    ''' <summary>
    ''' Reads ask for at most this many bytes; VB arrays declared with this bound hold one more
    ''' element, so the last slot of each buffer is never filled.
    ''' </summary>
    Const READ_BUFFER_SIZE As Integer = 50000
    Event UserConnError(ByVal sender As UserConnection, ByVal Data As String)
    Event LineReceived(ByVal sender As UserConnection, ByVal Data As String)

    Dim Reading As Boolean
    Dim ReadThread As Thread
    Dim MainClient As New TcpClient
    Dim readBuffer(READ_BUFFER_SIZE) As Byte

    Private strName As String
    Private _Connected As Boolean
    Dim streamRead As New MemoryStream
    Dim streamWrite As New MemoryStream

    ''' <summary>
    ''' Counts bytes appended to streamRead since it was last cleared; ProcessSocketCommand decodes
    ''' exactly this many bytes.
    ''' </summary>
    Private MyByteCounter As Integer
    Private _notifyData As System.IO.MemoryStream
    Private _processCommand As EventHandler

    Public Property Name() As String
        Get
            Return strName
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property

    Public Property Connected() As Boolean
        Get
            Connected = _Connected
        End Get
        Set(ByVal Value As Boolean)
            _Connected = Value
        End Set
    End Property

    Public Sub New()
        ' If the name does not resolve, no connection or thread is created and Connected stays
        ' False.
        If CheckByNameOrIP(HOSTNAME) Then
            Try
                MainClient.Connect(ResolveIpAddress(HOSTNAME), PORT_NUM)
                ReadThread = New Thread(AddressOf ReadThreadProc)
                ' Reading is set before Start so the loop does not see False and exit immediately.
                Reading = True
                ReadThread.Start()
                Connected = True
            Catch ex As SocketException
                Select Case ex.ErrorCode
                    Case SocketError.TimedOut
                        MsgBox("Server with name: " & [Global].Settings.GetString("HostName") & " on port: " & [Global].Settings.GetString("PortNumber") & " unreachable!", MsgBoxStyle.Exclamation)
                    Case SocketError.ConnectionRefused
                        MsgBox("Server's down. Restart server and try again.", MsgBoxStyle.Exclamation)
                    Case SocketError.HostNotFound
                        MsgBox("No server known as: ", MsgBoxStyle.Exclamation)
                    Case SocketError.HostUnreachable
                        MsgBox("No wireless connection?", MsgBoxStyle.Exclamation)
                    Case Else 'something else happened
                        MsgBox("Unknown error: " & CStr(ex.ErrorCode))
                End Select
                Connected = False
            End Try
        End If
    End Sub

    Private Sub ReadThreadProc()
        Try
            Dim stream As NetworkStream = MainClient.GetStream()
            While Reading = True
                ' Close is called from the reader thread itself here, so it clears Reading and
                ' closes the client before the thread returns.
                If LeaveBuilding = True Then
                    Call Close()
                    Return
                End If
                If stream.DataAvailable = True Then
                    Try
                        Dim dataByte() As Byte
                        dataByte = New Byte(READ_BUFFER_SIZE) {}
                        ' Read may return only part of a message; bytes accumulate in streamRead
                        ' across iterations until the terminator check passes.
                        Dim incomingByteCounter As Integer = stream.Read(dataByte, 0, READ_BUFFER_SIZE)
                        If incomingByteCounter > 0 Then
                            MyByteCounter = MyByteCounter + incomingByteCounter
                            streamRead.Write(dataByte, 0, incomingByteCounter)
                            If Network.CheckForTerminator(streamRead.ToArray()) Then
                                ' The reader pauses two seconds before handing off, so no further
                                ' bytes are read during that time.
                                Thread.Sleep(2000)
                                ProcessSocketCommand()
                            End If
                        Else
                            ' A zero-byte read means the remote side closed the connection, so the
                            ' loop ends and the client is closed.
                            Reading = False
                            Connected = False
                            MainClient.Close()
                        End If
                    Catch ex As Exception
                        Reading = False
                        Connected = False
                        RaiseEvent UserConnError(Me, "Connection error, please reconnect")
                    End Try
                End If
                ' The one-millisecond sleep lets other threads run while DataAvailable is polled.
                Thread.Sleep(1)
            End While
            stream = Nothing
        Catch ex As SocketException
            RaiseEvent UserConnError(Me, "Connection error, please reconnect")
        End Try
    End Sub

    Public Sub SendData(ByVal Data As String)
        Try
            Dim myNetworkStream As NetworkStream = MainClient.GetStream
            SyncLock myNetworkStream
                If MainClient.GetStream.CanWrite Then
                    ' Translate the passed message into ASCII and store it as a Byte array.
                    Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(Data + "<data_end>")
                    ' BeginWrite returns before the bytes are sent; MyStreamWriterCallBack
                    ' finishes the write.
                    MainClient.GetStream.BeginWrite(sendBytes, 0, sendBytes.Length, New AsyncCallback(AddressOf Me.MyStreamWriterCallBack), myNetworkStream)

                End If
            End SyncLock

        Catch ex As Exception
            Connected = False
            RaiseEvent UserConnError(Me, "Connection Error, please reconnect")
        End Try

    End Sub

    ''' <summary>
    ''' Sends like SendData, but reports failure through its result rather than UserConnError and
    ''' leaves Connected unchanged. True only means the write was started.
    ''' </summary>
    Public Function SendConChecker(ByVal Data As String) As Boolean
        Try
            Dim myNetworkStream As NetworkStream = MainClient.GetStream
            SyncLock myNetworkStream
                If MainClient.GetStream.CanWrite Then
                    ' Translate the passed message into ASCII and store it as a Byte array.
                    Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(Data + "<data_end>")
                    MainClient.GetStream.BeginWrite(sendBytes, 0, sendBytes.Length, New AsyncCallback(AddressOf Me.MyStreamWriterCallBack), myNetworkStream)

                End If
            End SyncLock
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub MyStreamWriterCallBack(ByVal ar As IAsyncResult)
        ' The stream that the write was started on: Close may have released the client since.
        Dim myNetworkStream As NetworkStream = CType(ar.AsyncState, NetworkStream)
        SyncLock myNetworkStream
            Try
                ' EndWrite surfaces any error from the asynchronous send; it is shown in a message
                ' box rather than raised as UserConnError.
                myNetworkStream.EndWrite(ar)
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End SyncLock

    End Sub

    Public Sub ProcessSocketCommand()

        Dim incomingString As String
        Try

            ' Assumes the buffer ends with Terminator. For example, 13 bytes with a 10-character
            ' Terminator leave 3 bytes, and MyByteCounter drops from 13 to 3.
            streamRead.SetLength(streamRead.Length - Terminator.Length)
            MyByteCounter = MyByteCounter - Terminator.Length
            streamRead.Position = 0

            Dim dataByte() As Byte = streamRead.ToArray()
            ' Decoding is limited to MyByteCounter bytes, so it must stay equal to the buffer
            ' length after the trim.
            incomingString = System.Text.Encoding.ASCII.GetString(dataByte, 0, MyByteCounter)

            ' Clearing both the buffer and the counter starts the next message from empty.
            streamRead.SetLength(0)
            MyByteCounter = 0

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Try
            ' The event runs on the reader thread, so handlers that touch controls run off the UI
            ' thread. Messages that arrived together are raised one by one.
            For Each line As String In incomingString.Split(New String() {Terminator}, StringSplitOptions.None)
                RaiseEvent LineReceived(Me, line)
            Next
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Public Sub Close()
        ' After the first call MainClient is Nothing, so repeated calls do nothing.
        If MainClient Is Nothing Then Exit Sub
        Reading = False
        ' The short pause gives the reader loop time to see Reading False before the client is
        ' closed.
        Thread.Sleep(100)
        MainClient.Close()
        MainClient = Nothing
    End Sub

    Private Function ResolveIpAddress(ByVal MyHostName As String) As IPAddress
        Dim MyIpAddress As IPAddress

        Try
            ' Get and display host information on the console
            Dim MyIpHostEntry As IPHostEntry = Dns.GetHostByName(MyHostName)
            ' Display host name
            Console.WriteLine("The primary host name is: " & MyIpHostEntry.HostName.ToString)
            ' Display any name aliases found
            If MyIpHostEntry.Aliases.Length > 0 Then
                Dim MyAlias As String
                Console.WriteLine("Aliases found are:")
                For Each MyAlias In MyIpHostEntry.Aliases
                    Console.WriteLine(MyAlias)
                Next
            End If
            ' Display all IP addresses found
            Console.WriteLine("IP addresses found are:")
            ' Only the first address in AddressList is returned. If the list is empty or the
            ' lookup throws, the function returns Nothing.
            For Each MyIpAddress In MyIpHostEntry.AddressList

                Return MyIpAddress


            Next
        Catch e As Exception
            Console.WriteLine("GetHostByName failed with error: " & e.Message)
        End Try


    End Function

    Public Function CheckByNameOrIP(ByVal vw_name As String) As Boolean
        Dim vl_IPAddress As System.Net.IPAddress
        Dim vl_message As String

        Try
            ' Only a SocketException is turned into False and a UserConnError event; other
            ' exceptions reach the caller.
            vl_IPAddress = System.Net.Dns.Resolve(vw_name).AddressList(0)
        Catch e As Sockets.SocketException
            vl_message = e.Message
            RaiseEvent UserConnError(Me, vl_message + " " + vw_name)
            Return False
        End Try
        Return True

    End Function


End Class
