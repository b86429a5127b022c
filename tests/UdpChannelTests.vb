Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>
''' UdpChannel is all Shared, so its tests stay in this one class, which xunit runs one test at a time.
''' Every test that starts listening stops it: the receive thread is a foreground thread.
''' </summary>
Public Class UdpChannelTests
    Implements IDisposable

    Private ReadOnly Received As New List(Of String)

    Public Sub New()
        AddHandler UdpChannel.MessageReceived, AddressOf OnMessage
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler UdpChannel.MessageReceived, AddressOf OnMessage
    End Sub

    Private Sub OnMessage(data As String)
        SyncLock Received
            Received.Add(data)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Binds without SO_REUSEADDR, which Mono sets on every socket, so that no other socket shares the port
    ''' </summary>
    Private Shared Function BindExclusive(port As Integer) As UdpClient
        Dim client As New UdpClient()
        client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
        client.Client.Bind(New IPEndPoint(IPAddress.Loopback, port))
        Return client
    End Function

    Private Shared Function PortOf(client As UdpClient) As Integer
        Return CType(client.Client.LocalEndPoint, IPEndPoint).Port
    End Function

    ''' <summary>
    ''' Listens on a free port, which is also where SendMessage sends to
    ''' </summary>
    Private Shared Function Listen(kind As EncodingKind) As Integer
        Dim port As Integer
        Using probe As UdpClient = BindExclusive(0)
            port = PortOf(probe)
        End Using
        UdpChannel.LocalPort = port
        UdpChannel.RemotePort = port
        UdpChannel.TextEncoding = kind
        UdpChannel.GenerateToken()
        UdpChannel.StartListening()
        Return port
    End Function

    Private Function ReceivedAfter(count As Integer) As String()
        Dim deadline As Date = Now.AddSeconds(5)
        Do
            SyncLock Received
                If Received.Count >= count OrElse Now > deadline Then Return Received.ToArray()
            End SyncLock
            Thread.Sleep(20)
        Loop
    End Function

    ''' <summary>
    ''' Ends the receive loop with the stop marker, as StopListening does when its own send reaches
    ''' this listener: the stand-in hides that destination, and Mono crashes when Thread.Abort meets
    ''' the loop still running on its closed socket (seen here).
    ''' </summary>
    Private Shared Sub EndReceiveLoop(port As Integer)
        Dim marker() As Byte = Encoding.ASCII.GetBytes(UdpChannel.Token.Trim & "1638450687")
        Using sender As New UdpClient()
            sender.Send(marker, marker.Length, "127.0.0.1", port)
        End Using
    End Sub

    ''' <summary>
    ''' The port is free again and a datagram sent to it no longer reaches MessageReceived
    ''' </summary>
    Private Sub AssertNotListening(port As Integer, countBefore As Integer)
        Using other As UdpClient = BindExclusive(port)
            other.Send(New Byte() {72, 105}, 2, "127.0.0.1", port)
            Thread.Sleep(300)
        End Using
        Assert.Equal(countBefore, ReceivedAfter(countBefore).Length)
    End Sub

    <Fact>
    Public Sub MessagesArriveAsSentUntilStopListening()
        Dim port As Integer = Listen(EncodingKind.Auto)
        Try
            UdpChannel.SendMessage("127.0.0.1", "Hello 42")
            ReceivedAfter(1)
            UdpChannel.TextEncoding = EncodingKind.UTF8
            UdpChannel.SendMessage("127.0.0.1", "Grüße, мир")
            Assert.Equal({"Hello 42", "Grüße, мир"}, ReceivedAfter(2))
        Finally
            EndReceiveLoop(port)
            UdpChannel.StopListening()
        End Try
        AssertNotListening(port, 2)
    End Sub

    <Fact>
    Public Sub AutoDetectsUtf16()
        Dim port As Integer = Listen(EncodingKind.Auto)
        Try
            Dim data() As Byte = Encoding.Unicode.GetBytes("Привет, мир")
            Using sender As New UdpClient()
                sender.Send(data, data.Length, "127.0.0.1", port)
            End Using
            Assert.Equal({"Привет, мир"}, ReceivedAfter(1))
        Finally
            EndReceiveLoop(port)
            UdpChannel.StopListening()
        End Try
    End Sub

    <Fact>
    Public Sub DisconnectEndsListening()
        Dim port As Integer = Listen(EncodingKind.Auto)
        EndReceiveLoop(port)
        UdpChannel.Disconnect()
        AssertNotListening(port, 0)
    End Sub

    <Fact>
    Public Sub PortInUseIsLogged()
        Using holder As UdpClient = BindExclusive(0)
            Dim port As Integer = PortOf(holder)
            Dim expected As SocketException = Assert.Throws(Of SocketException)(Function() New UdpClient(port))
            SystemHelpers.LastMessage = String.Empty
            UdpChannel.LocalPort = port
            Try
                UdpChannel.StartListening()
                Assert.EndsWith(expected.Message, SystemHelpers.LastMessage)
            Finally
                UdpChannel.StopListening()
            End Try
        End Using
    End Sub
End Class
