Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Main window: hands the user's input on to the UDP channel and the system helpers
''' </summary>
Partial Class MainWindow
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If IsAlreadyRunning() Then
            GetApplication().Shutdown()
            Return
        End If
        UpgradeSettingsIfNeeded()
        StartWithWindowsBox.IsChecked = SettingsAccessor.GetSettings().StartWithWindows
        ManageStartupShortcut(ResourceLocator.bf(-1690286911))
        EncodingBox.ItemsSource = [Enum].GetValues(GetType(EncodingKind))
        EncodingBox.SelectedItem = EncodingKind.Auto
        ' The event comes on the receive thread, so the list is changed through the dispatcher.
        AddHandler UdpChannel.MessageReceived, Sub(data) Dispatcher.InvokeAsync(Sub() MessagesList.Items.Add(data))
    End Sub

    Private Sub ConnectButton_Click(sender As Object, e As RoutedEventArgs) Handles ConnectButton.Click
        ' An empty box gives 0; local port 0 lets the system pick a free port.
        UdpChannel.LocalPort = CInt(Val(LocalPortBox.Text))
        UdpChannel.RemotePort = CInt(Val(RemotePortBox.Text))
        UdpChannel.TextEncoding = CType(EncodingBox.SelectedItem, EncodingKind)
        UdpChannel.GenerateToken()
        UdpChannel.StartListening()
    End Sub

    Private Sub SendButton_Click(sender As Object, e As RoutedEventArgs) Handles SendButton.Click
        UdpChannel.SendMessage(RemoteHostBox.Text, MessageTextBox.Text)
    End Sub

    Private Sub DisconnectButton_Click(sender As Object, e As RoutedEventArgs) Handles DisconnectButton.Click
        UdpChannel.Disconnect()
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As EventArgs) Handles Me.Closing
        UdpChannel.StopListening()
    End Sub

    Private Sub StartWithWindowsBox_Click(sender As Object, e As RoutedEventArgs) Handles StartWithWindowsBox.Click
        SettingsAccessor.GetSettings().StartWithWindows = StartWithWindowsBox.IsChecked.Value
        SettingsAccessor.GetSettings().Save()
        ManageStartupShortcut(ResourceLocator.bf(-1690286911))
    End Sub

    Private Sub AlwaysOnTopBox_Click(sender As Object, e As RoutedEventArgs) Handles AlwaysOnTopBox.Click
        SetAlwaysOnTop(New WindowInteropHelper(Me).Handle.ToInt64(), AlwaysOnTopBox.IsChecked.Value)
    End Sub
End Class

''' <summary>
''' UDP networking
''' </summary>
Module UdpNetwork
    ''' <summary>
    ''' UDP channel: sends messages and listens for incoming ones
    ''' </summary>
    Partial Friend NotInheritable Class UdpChannel

        ''' <summary>
        ''' Raised on the receive thread, not the UI thread, so WPF handlers must marshal to the
        ''' dispatcher before touching controls.
        ''' </summary>
        Public Shared Event MessageReceived As MessageHandler
        Public Shared Event StatusChanged As StatusHandler

        Friend Shared LocalPort As Integer = 0
        Friend Shared RemotePort As Integer = 0
        Friend Shared TextEncoding As EncodingKind = Nothing
        Friend Shared Token As String = String.Empty

        ''' <summary>
        ''' Port the receiving client was bound to
        ''' </summary>
        Private Shared BoundPort As Integer

        ''' <summary>
        ''' Client used for sending
        ''' </summary>
        Private Shared UdpClientRequests As UdpClient = New UdpClient

        ''' <summary>
        ''' Client used for receiving
        ''' </summary>
        Private Shared UdpClientRequestsReceive As UdpClient = New UdpClient

        ''' <summary>
        ''' Thread
        ''' </summary>
        Private Shared UdpSocketThread As Thread

        ''' <summary>
        ''' Lock object for sending
        ''' </summary>
        Private Shared UdpClientObject As Object = New Object

        ''' <summary>
        ''' Generates a new token
        ''' </summary>
        Friend Shared Sub GenerateToken()
            ' Rnd returns a value in [0, 1), so the token stays below 10000000; for example 0.25
            ' gives "2500000".
            Token = (Rnd() * 10000000.0F).ToString()
        End Sub

        ''' <summary>
        ''' UDP send
        ''' </summary>
        ''' <param name="ClientHost"></param>
        ''' <param name="Data"></param>
        Friend Shared Sub SendMessage(ClientHost As String, Data As String)
            Dim EncodedData() As Byte = Nothing
            ' Connect only sets the default remote host of the one shared client, so Connect and
            ' Send must stay under the same lock or concurrent callers could send to each other's
            ' host.
            SyncLock UdpClientObject
                Try
                    UdpClientRequests.Connect(ClientHost, RemotePort)
                    Select Case TextEncoding
                        ' Auto sends ASCII, which turns every non-ASCII character into "?"; only
                        ' the receiving side detects encodings.
                        Case EncodingKind.Auto, EncodingKind.ASCII
                            EncodedData = Encoding.ASCII.GetBytes(Data)
                        Case EncodingKind.UTF7
                            EncodedData = Encoding.UTF7.GetBytes(Data)
                        Case EncodingKind.UTF8
                            EncodedData = Encoding.UTF8.GetBytes(Data)
                        Case EncodingKind.UTF32
                            EncodedData = Encoding.UTF32.GetBytes(Data) ' Unicode (UTF32)
                        Case EncodingKind.Unicode
                            EncodedData = Encoding.Unicode.GetBytes(Data) ' Unicode (UTF16)
                    End Select
                    UdpClientRequests.Send(EncodedData, EncodedData.Length)
                Catch ex As Exception
                    ' Failures are logged and not rethrown, so callers cannot tell whether the
                    ' message left.
                    LogError(ex.TargetSite.Name & "1788697292" & ex.Message)
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' UDP Receive
        ''' </summary>
        Friend Shared Sub StartListening()
            Try
                BoundPort = LocalPort
                ' A start without a stop first releases the previous client and ends its thread.
                UdpClientRequestsReceive.Close()
                If UdpSocketThread IsNot Nothing Then
                    UdpSocketThread.Abort()
                    UdpSocketThread.Join()
                End If
                ' If the port is taken, the exception is logged and no receive thread starts. Port
                ' 0 lets the system pick a free port.
                UdpClientRequestsReceive = New UdpClient(LocalPort)
                UdpSocketThread = New Thread(New ThreadStart(AddressOf UdpReceiveHandlerReceive))
                UdpSocketThread.Start()
            Catch exc As Exception
                LogError(exc.TargetSite.Name & "1788697292" & exc.Message)
            End Try
        End Sub

        ''' <summary>
        ''' UDP Receive loop
        ''' </summary>
        Private Shared Sub UdpReceiveHandlerReceive()
            Dim receivedData As Byte()
            Dim EncodingDetected As EncodingKind
            Dim Strings As String
            While True
                ' Every exception is swallowed so one bad datagram does not stop listening; the
                ' loop ends only through the marker below or Abort.
                Try
                    ' receive data from client by udp protocol
                    Dim RemoteIpEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
                    receivedData = UdpClientRequestsReceive.Receive(RemoteIpEndPoint)
                    ' Detection runs per datagram, so two messages from the same peer can be
                    ' decoded with different encodings.
                    If TextEncoding = EncodingKind.Auto Then
                        EncodingDetected = DetectGoodEncoding(receivedData)
                    Else : EncodingDetected = TextEncoding
                    End If
                    ' Stays empty if the kind matches no case, and the empty text is still raised
                    ' as a message.
                    Strings = String.Empty
                    Select Case EncodingDetected
                        Case EncodingKind.ASCII ' A
                            Strings = Encoding.ASCII.GetString(receivedData)
                        Case EncodingKind.UTF7 ' 7
                            Strings = Encoding.UTF7.GetString(receivedData)
                        Case EncodingKind.UTF8 ' 8
                            Strings = Encoding.UTF8.GetString(receivedData)
                        Case EncodingKind.UTF32 ' 32
                            Strings = Encoding.UTF32.GetString(receivedData)
                        Case EncodingKind.Unicode ' 16
                            Strings = Encoding.Unicode.GetString(receivedData)
                    End Select

                    ' Must be built exactly as in StopListening. The marker is plain ASCII text,
                    ' so auto-detection decodes it as ASCII, matching what SendMessage sends for
                    ' Auto.
                    Dim SenderGuid As String = Token.Trim & "1638450687"
                    ' Ends the loop and the thread; this is how StopListening releases the blocked
                    ' Receive.
                    If Strings = SenderGuid Then Exit Sub

                    RaiseEvent MessageReceived(Strings)
                    Thread.Sleep(0) ' To not frezze other threads and main thread
                Catch ex As Exception
                End Try
            End While
        End Sub

        ''' <summary>
        ''' Stop listening
        ''' </summary>
        Friend Shared Sub StopListening()
            Try
                Dim NodeCast As String = ResourceLocator.bf(-1690288088)
                Dim CurrentGuid As String = Token.Trim & "1638450687"

                ' Wakes the blocked Receive with the marker so the loop exits on its own; this
                ' works only if the datagram reaches this listener.
                SendMessage(NodeCast, CurrentGuid)

                ' Gives the receive thread time to read the marker before the socket is closed.
                Thread.Sleep(100)

                UdpClientRequestsReceive.Close()

                If UdpSocketThread IsNot Nothing Then
                    ' Abort ends the thread even though the loop catches every exception, because
                    ' a ThreadAbortException is raised again at the end of each Catch block.
                    UdpSocketThread.Abort()
                    Thread.Sleep(300)
                End If
            Catch ex As Exception
                LogError(ex.TargetSite.Name & "1788697292" & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Disconnect
        ''' </summary>
        Friend Shared Sub Disconnect()
            Try
                Dim NodeCast As String = ResourceLocator.bf(-1690288088)
                Dim DisconnectMessage As String = ResourceLocator.bf(-1690287103)
                ' This message is not the marker, so the receive loop keeps running until Close
                ' and Abort below stop it.
                SendMessage(NodeCast, DisconnectMessage)

                Thread.Sleep(100)

                UdpClientRequestsReceive.Close()

                If UdpSocketThread IsNot Nothing Then
                    UdpSocketThread.Abort()
                    Thread.Sleep(300)
                End If
            Catch ex As Exception
                LogError(ex.TargetSite.Name & "1788697292" & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Detecting encoding mode
        ''' </summary>
        ''' <param name="data"></param>
        ''' <returns></returns>
        Private Shared Function DetectGoodEncoding(data As Byte()) As EncodingKind
            ' None of these decodings throws on invalid bytes; invalid sequences become
            ' replacement characters, which are not letters or digits.
            Dim StringsA = Encoding.ASCII.GetString(data) ' A
            Dim StringsUTF7 = Encoding.UTF7.GetString(data) ' 7
            Dim StringsUTF8 = Encoding.UTF8.GetString(data) ' 8
            Dim StringsUTF32 = Encoding.UTF32.GetString(data) ' 32
            Dim StringsUnicode = Encoding.Unicode.GetString(data) ' 16

            Dim ListOfSymbolCounts As New List(Of Integer)
            ListOfSymbolCounts.Add(CountOfAlphanumericSymbols(StringsA))
            ListOfSymbolCounts.Add(CountOfAlphanumericSymbols(StringsUTF7))
            ListOfSymbolCounts.Add(CountOfAlphanumericSymbols(StringsUTF8))
            ListOfSymbolCounts.Add(CountOfAlphanumericSymbols(StringsUTF32))
            ListOfSymbolCounts.Add(CountOfAlphanumericSymbols(StringsUnicode))

            ' The winner is the decoding with the most letters and digits; ties go to the first in
            ' the order ASCII, UTF-7, UTF-8, UTF-32, UTF-16. For the bytes of "Hi", ASCII, UTF-7
            ' and UTF-8 each count 2, so ASCII wins.
            Dim Max As Integer = ListOfSymbolCounts.Max

            ' An empty datagram counts 0 everywhere and so returns ASCII.
            If CountOfAlphanumericSymbols(StringsA) = Max Then
                Return EncodingKind.ASCII
            ElseIf CountOfAlphanumericSymbols(StringsUTF7) = Max Then
                Return EncodingKind.UTF7
            ElseIf CountOfAlphanumericSymbols(StringsUTF8) = Max Then
                Return EncodingKind.UTF8
            ElseIf CountOfAlphanumericSymbols(StringsUTF32) = Max Then
                Return EncodingKind.UTF32
            Else
                Return EncodingKind.Unicode
            End If
        End Function

        ''' <summary>
        ''' Count of alphanumeric symbols
        ''' </summary>
        ''' <param name="Strings"></param>
        ''' <returns></returns>
        Private Shared Function CountOfAlphanumericSymbols(Strings As String) As Integer
            Dim CountOfSymb As Integer = 0
            ' Empty text gives 0; only letters and digits count, so "a b!" gives 2.
            If Strings.Length > 0 Then
                For Each s As Char In Strings.ToCharArray
                    If Char.IsLetterOrDigit(s) Then CountOfSymb += 1
                Next

            End If
            Return CountOfSymb
        End Function

        Public Delegate Sub StatusHandler(data As String)
        Public Delegate Sub MessageHandler(data As String)
    End Class

    ''' <summary>
    ''' Text encoding of the messages; Auto detects it for each received datagram
    ''' </summary>
    Friend Enum EncodingKind
        Auto
        ASCII
        UTF7
        UTF8
        UTF32
        Unicode
    End Enum
End Module
