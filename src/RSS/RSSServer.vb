' Serves one TCP client on the loopback interface with an ASCII intro header, binary spectrum
' frames and framed replies to text control commands. A Windows Forms timer polls for a pending
' connection once a second. When a client is waiting, the tick stops the timer and blocks until
' the accept callback has sent the header and started a thread-pool loop that reads control lines.
' Spectra come in through the spectrum property or DataHandler, which reverse the channel order
' and end each frame with a two-byte trailer. Every write goes through SendComplete under one
' lock, so spectrum frames and control replies are not interleaved.
Imports System.Net, System.Net.Sockets, System.Threading, System.IO, System.Text
Namespace RSS
    ''' <summary>
    ''' Provides methods to establish a server-client connection using a specific binary communication protocol.
    ''' The server is started automatically, and starts listening for a client immediately.
    ''' Shutting down the server has to be done manually, by calling the corresponding method from the program shutdown routine.
    ''' </summary>
    ''' <remarks>The header is a human readable string, that includes information about the server.  
    ''' The format is (end line characters are NOT transmitted):
    ''' "F ^number^|S ^number^|O ^number^|A ^number^|C ^number^|", where ^number^ is a sequence of ASCII characters representing a string of digits in base 10.
    ''' </remarks>
    Public Class RSSServer
        Inherits TcpListener
        Dim stream As NetworkStream
        ''' <summary>
        ''' A Windows Forms timer, so Tick runs on the UI thread and only fires while that thread
        ''' pumps messages; WaitForConnection pumps for this reason.
        ''' </summary>
        Dim WithEvents t As New System.Windows.Forms.Timer
        ''' <summary>
        ''' Stays Nothing until a client is accepted, so sending before that fails.
        ''' </summary>
        Dim clientSocket As Socket
        ''' <summary>
        ''' Lock object that keeps whole frames together in SendComplete when the caller's thread
        ''' and the control reader thread both send.
        ''' </summary>
        Private ReadOnly sendGate As New Object()
        ''' <summary>
        ''' Loop condition for ControlReceiveLoop; stopAll clears it, and so does the loop itself on
        ''' exit.
        ''' </summary>
        Private controlReaderRunning As Boolean
        Private _ControlCommandHandler As Func(Of String, String)

        ''' <summary>
        ''' Called on the control reader thread with the text after the RSSCTL/1| prefix. Its return
        ''' value is sent back as the response, and an exception it throws becomes an ERROR
        ''' response.
        ''' </summary>
        Public Property ControlCommandHandler As Func(Of String, String)
            Get
                Return _ControlCommandHandler
            End Get
            Set(value As Func(Of String, String))
                _ControlCommandHandler = value
            End Set
        End Property

        ''' <summary>
        ''' If comes True, then data socket is free for sending.
        ''' </summary>
        Public Shared clientConnected As New Threading.ManualResetEvent(False)
        Private rectype As ReceiverType
        ''' <summary>
        ''' Clamping bounds for scaled samples; bitmax is also reported as the A field of the intro
        ''' header.
        ''' </summary>
        Private bitmin, bitmax As Single
        Private outputBits As RSSOutputBits = RSSOutputBits.twelvebit
        ''' <summary>
        ''' The number of channels exported per receiver in each spectrum.
        ''' </summary>
        Public ExportedChannelCount As Integer

        ''' <summary>
        ''' Order matters: df and ExportedChannelCount are set before freqcent because its setter
        ''' divides by df and centres that many channels. An unsupported bit setting throws before
        ''' the listener starts. The listener starts before the timer, so the first Tick can already
        ''' find a waiting client.
        ''' </summary>
        Public Sub New(port As Integer, fCount As Integer, dfin As Double, fCent As Double,
                       Optional fOffset As Double = 0, Optional rt As ReceiverType = ReceiverType.RTLDongle,
                       Optional rssBits As RSSOutputBits = RSSOutputBits.twelvebit)
            MyBase.New(New IPEndPoint(IPAddress.Loopback, port))
            df = dfin
            ExportedChannelCount = fCount
            freqcent = fCent
            FreqOffset = fOffset
            rectype = rt
            outputBits = rssBits

            bitmin = 0
            Select Case outputBits
                Case RSSOutputBits.twelvebit
                    bitmax = 4095
                Case RSSOutputBits.fourteenbit
                    bitmax = 16383
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(rssBits), rssBits, "RSS output must be 12-bit or 14-bit.")
            End Select
            Start()
            t.Interval = 1000
            t.Start()
        End Sub
        ''' <summary>
        ''' Stops the timer before accepting so only this client is taken, then blocks the UI thread
        ''' on clientConnected until BASHandler has finished. Nothing here restarts the timer.
        ''' </summary>
        Public Sub listenertimerhandler(x As Object, y As EventArgs) Handles t.Tick
            If Pending() Then
                t.Stop()
                clientConnected.Reset()
                BeginAcceptSocket(AddressOf BASHandler, Me)
                clientConnected.WaitOne()
            End If
        End Sub
        ''' <summary>
        ''' True until a client is accepted, because the tick stops the timer; WaitForConnection
        ''' treats the change from True to False as the connection signal.
        ''' </summary>
        Public ReadOnly Property listening As Boolean
            Get
                Return t.Enabled
            End Get
        End Property
        ''' <summary>
        ''' Accept callback on a pool thread. It takes the socket, sends the intro header, starts
        ''' the control reader, and only then releases the tick blocked in listenertimerhandler.
        ''' </summary>
        Public Sub BASHandler(u As IAsyncResult)
            Dim tcp As TcpListener = DirectCast(u.AsyncState, TcpListener)
            clientSocket = tcp.EndAcceptSocket(u)
            clientSocket.Blocking = True
            printf("Client connected completed")
            Dim b = IntroByte()
            SendComplete(b)
            controlReaderRunning = True
            ' On the thread pool, Receive can block without holding up this callback.
            ThreadPool.QueueUserWorkItem(AddressOf ControlReceiveLoop)
            clientConnected.Set()
        End Sub

        ''' <summary>
        ''' Generates the Intro header as a string, to be sent to the client.
        ''' </summary>
        Public Function IntroString() As String
            ' Example: df 1000, 5 channels and centre 1,000,000 give "F 1000000|S 4000|O 0|A
            ' 4095|C 5|". CLng keeps centres above 2.1 GHz from overflowing.
            Return sprintf("F %d|S %d|O %d|A %d|C %d|", CLng(freqcent), CLng(freqspan), CLng(FreqOffset), CInt(bitmax), ExportedChannelCount)
        End Function
        ''' <summary>
        ''' ASCII bytes of IntroString, sent with no terminator or length prefix.
        ''' </summary>
        Public Function IntroByte() As Byte()
            Return Encoding.ASCII.GetBytes(IntroString())
        End Function
        ''' <summary>
        ''' Reusable buffer for the Int16 DataHandler, reallocated only when the number of values
        ''' per frame changes.
        ''' </summary>
        Dim frameBytes() As Byte
        ''' <summary>
        ''' Sends already-quantised samples as one frame of 2 bytes per value plus a two-byte
        ''' trailer; with 5 channels and 2 receivers that is 10 values and 22 bytes. The caller's
        ''' array is reversed in place and comes back in reverse channel order.
        ''' </summary>
        Public Sub DataHandler(data() As Int16, Optional bigendian As Boolean = False)
            'send data out via networkstream
            Dim c = ExportedChannelCount * ReceiverCount
            Dim b = c * 2 + 2
            If frameBytes Is Nothing OrElse frameBytes.Length <> b Then ReDim frameBytes(b - 1)
            If data.Length <> c Then Throw New ApplicationException(sprintf("%s.DataHandler - array provided (%d) does not have the correct length (%d).", Me.GetType().Name, data.Length, c))
            ' Reversing the Int16 elements puts the last channel first; BlockCopy then writes each
            ' value in the machine's byte order.
            Array.Reverse(data)
            Buffer.BlockCopy(data, 0, frameBytes, 0, 2 * data.Length)
            ' Swaps each byte pair so the high byte goes first; the trailer pair is swapped too
            ' but is overwritten right after.
            If bigendian Then
                Dim l As Integer = frameBytes.Length - 2
                For i As Integer = 0 To l Step 2
                    Dim t As Byte = frameBytes(i)
                    frameBytes(i) = frameBytes(i + 1)
                    frameBytes(i + 1) = t
                Next
            End If
            frameBytes(frameBytes.Length - 2) = &HFE
            frameBytes(frameBytes.Length - 1) = &HFE
            SendComplete(frameBytes)

        End Sub
        ''' <summary>
        ''' The centre is derived from whole channel numbers, so it can differ from the value set.
        ''' Example: with df 1000 and 4 channels, setting 1,000,000 gives 1000 - 1.5 = 998.5, which
        ''' CInt rounds to even 998. chan2 is then 1001, and the getter returns 999,500.
        ''' </summary>
        Public Property freqcent As Double
            Get
                Return 0.5 * (freq1 + freq2)
            End Get
            Set(value As Double)
                ' df and ExportedChannelCount must be set first; a df of zero makes the quotient
                ' infinite or NaN and CInt throws.
                chan1var = CInt(value / df - 0.5 * (ExportedChannelCount - 1))
                chan2var = chan1var + ExportedChannelCount - 1
            End Set
        End Property
        Public ReadOnly Property chan1 As Integer
            Get
                Return chan1var
            End Get
        End Property
        Public ReadOnly Property chan2 As Integer
            Get
                Return chan2var
            End Get
        End Property
        ''' <summary>
        ''' Distance between the first and last channel centres, which is (ExportedChannelCount - 1)
        ''' * df.
        ''' </summary>
        Public ReadOnly Property freqspan As Double
            Get
                Return freq2 - freq1
            End Get
        End Property
        Public ReadOnly Property freq1 As Double
            Get
                Return chan1var * df
            End Get
        End Property
        Public ReadOnly Property freq2 As Double
            Get
                Return chan2var * df
            End Get
        End Property
        Public chan1var, chan2var As Integer
        Dim fovar As Double
        Public Property FreqOffset As Double
            Get
                Return fovar
            End Get
            Set(x As Double)
                fovar = x
            End Set
        End Property
        ''' <summary>
        ''' df is the step size in Hz between sample frequencies differing by 1.
        ''' </summary>
        Public df As Double

        ''' <summary>
        ''' Values per frame are ExportedChannelCount times this count.
        ''' </summary>
        Public ReadOnly Property ReceiverCount As Integer
            Get
                Select Case rectype
                    Case ReceiverType.FSX12bitSwitching : Return 2
                    Case ReceiverType.RTLDongle : Return 1
                    Case ReceiverType.SingleReceiver : Return 1
                    Case ReceiverType.DualReceiver : Return 2
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Scales each value as (S + offset) * scale * bitmax, clamps it to 0..bitmax and rounds
        ''' with CInt. Example at 12 bits: S 0.5 with offset 0 and scale 1 gives 2047.5, which
        ''' rounds to even 2048, while S 1.2 clamps to 4095. S must hold ExportedChannelCount *
        ''' ReceiverCount values.
        ''' </summary>
        Public WriteOnly Property spectrum(Optional offset As Double = 0, Optional scale As Double = 1, Optional bigendian As Boolean = False) As Double()
            Set(S() As Double)
                Dim numchan As Integer = ExportedChannelCount * ReceiverCount
                Dim t As Integer = numchan * 2 + 2
                ' These static buffers belong to this instance and are reallocated only when the
                ' value count changes. The trailer is copied in at that point and never
                ' overwritten, because the BlockCopy and the swap loop both stop before the last
                ' two bytes.
                Static data() As Int16
                Static send() As Byte
                Static s1 As Double()
                If data Is Nothing OrElse data.Length <> numchan Then
                    ReDim data(numchan - 1), send(t - 1), s1(numchan - 1)
                    Array.Copy(RSSBase.fefe, 0, send, send.Length - 2, 2)
                    printf("RSS.RSSServer.spectrum - chan count %d; rcvrs x cc %d; byte len %d", ExportedChannelCount, numchan, t)
                End If
                If S.Length <> numchan Then Throw New ArgumentException(sprintf("%s.DataHandler - array provided (%d) does not have the correct length (%d).", Me.GetType().Name, S.Length, numchan))
                Dim dataScaled As Double = scale * bitmax
                For i As Integer = 0 To numchan - 1
                    Dim rescaled As Double = dataScaled * (S(i) + offset)
                    data(i) = CInt(Math.Max(bitmin, Math.Min(rescaled, bitmax)))
                Next
                Array.Reverse(data)
                Buffer.BlockCopy(data, 0, send, 0, send.Length - 2)
                If bigendian Then
                    Dim l As Integer = send.Length - 3
                    For i As Integer = 0 To l Step 2
                        Dim tmp As Byte = send(i)
                        send(i) = send(i + 1)
                        send(i + 1) = tmp
                    Next
                End If
                SendComplete(send)
            End Set
        End Property

        ''' <summary>
        ''' Loops because Socket.Send can accept fewer bytes than asked. Holding the lock for the
        ''' whole loop keeps a frame contiguous while the reader thread sends a response.
        ''' </summary>
        Private Sub SendComplete(bytes() As Byte)
            SyncLock sendGate
                Dim sent As Integer = 0
                Do While sent < bytes.Length
                    Dim count As Integer = clientSocket.Send(bytes, sent, bytes.Length - sent, SocketFlags.None)
                    If count <= 0 Then Throw New IOException("The RSS socket closed before a complete frame was sent.")
                    sent += count
                Loop
            End SyncLock
        End Sub

        ' Receives external control lines.
        '
        ' Control line format:
        '   RSSCTL/1|<command>
        '
        ' Error response format:
        '   <command token>|ERROR|<message>
        Private Sub ControlReceiveLoop(state As Object)
            ' Holds received text not yet ended by a line feed, since one Receive may carry part
            ' of a line or several lines.
            Dim packet As New Text.StringBuilder()
            Dim receiveBuffer(511) As Byte

            Try
                While controlReaderRunning AndAlso clientSocket IsNot Nothing AndAlso clientSocket.Connected
                    ' Blocks until data arrives; a return of 0 means the peer closed the
                    ' connection.
                    Dim count = clientSocket.Receive(receiveBuffer)
                    If count <= 0 Then Exit While

                    packet.Append(Encoding.ASCII.GetString(receiveBuffer, 0, count))

                    While True
                        Dim newLine = packet.ToString().IndexOf(ChrW(10))
                        If newLine < 0 Then Exit While

                        ' Example: "RSSCTL/1|7|GAIN|20" followed by CR LF yields the command
                        ' "7|GAIN|20". Lines without that exact nine-character prefix are dropped
                        ' with no response.
                        Dim line = packet.ToString(0, newLine).Trim(ChrW(13), ChrW(10), " "c)
                        packet.Remove(0, newLine + 1)

                        If line.StartsWith("RSSCTL/1|", StringComparison.Ordinal) Then
                            ProcessControlLine(line.Substring(9))
                        End If
                    End While

                    ' Checked after the complete lines are taken; a remainder above 8192
                    ' characters is dropped.
                    If packet.Length > &H2000 Then packet.Length = 0
                End While
            Catch ex As SocketException
                ' Normal when the GUI disconnects or the socket is closed.
            Catch ex As ObjectDisposedException
                ' Normal during shutdown.
            Catch ex As Exception
                ' Do not let a control parser failure disrupt the frame sender.
            Finally
                ' Records that the reader has stopped; nothing in this class starts it again for
                ' the same socket.
                controlReaderRunning = False
            End Try
        End Sub
        ''' <summary>
        ''' Sends exactly one response per control line. When the handler is missing or throws, the
        ''' reply starts with the command's first field, or with 0 if there is no |. Example:
        ''' "7|GAIN|x" whose handler throws "bad|value" replies "7|ERROR|bad/value".
        ''' </summary>
        Private Sub ProcessControlLine(command As String)
            Dim response As String
            Try
                If ControlCommandHandler Is Nothing Then
                    response = command.Split("|"c)(0) & "|ERROR|CONTROL_NOT_AVAILABLE"
                Else
                    response = ControlCommandHandler.Invoke(command)
                End If
            Catch ex As Exception
                ' Pipes and line breaks are replaced so the message stays a single field on a
                ' single line.
                response = If(command.Contains("|"), command.Substring(0, command.IndexOf("|"c)), "0") &
                           "|ERROR|" & ex.Message.Replace("|", "/").Replace(vbCr, " ").Replace(vbLf, " ")
            End Try

            SendControlResponse(response)
        End Sub

        ''' <summary>
        ''' Frame layout: 8-byte signature, 2-byte big-endian payload length, UTF-8 payload, then FF
        ''' FF, for payload + 12 bytes in total. A 5-byte response gives length bytes 00 05 and a
        ''' 17-byte frame. The length has to fit in 16 bits, hence the check.
        ''' </summary>
        Private Sub SendControlResponse(response As String)
            Dim responseBytes = Encoding.UTF8.GetBytes(response)
            If responseBytes.Length > UShort.MaxValue Then Throw New InvalidDataException("The RSS control response is too long.")

            Dim frame(responseBytes.Length + 11) As Byte
            Dim signature() As Byte = {&HFE, &HFE, &HFA, &HFA, Asc("R"c), Asc("S"c), Asc("S"c), Asc("1"c)}
            Array.Copy(signature, frame, signature.Length)
            frame(8) = CByte((responseBytes.Length >> 8) And &HFF)
            frame(9) = CByte(responseBytes.Length And &HFF)
            Array.Copy(responseBytes, 0, frame, 10, responseBytes.Length)
            frame(frame.Length - 2) = &HFF
            frame(frame.Length - 1) = &HFF
            SendComplete(frame)
        End Sub
        ''' <summary>
        ''' Maps (d + offset) * scale directly to a count clamped to 0..bitmax, without the extra
        ''' bitmax factor the spectrum property applies; with offset 0 and scale 2000, a value of
        ''' 1.0 becomes 2000. The static buffer takes its size from the first call's length and is
        ''' reused after that.
        ''' </summary>
        Public Sub DataHandler(d() As Single, ByRef offset As Single, ByRef scale As Single, Optional bigendian As Boolean = False)
            Static S() As Int16
            If S Is Nothing Then ReDim S(d.Length - 1)
            For i As Integer = 0 To d.Length - 1
                S(i) = CInt(Math.Min(Math.Max(bitmin, (d(i) + offset) * scale), bitmax))
            Next
            DataHandler(S, bigendian)

        End Sub
        ''' <summary>
        ''' Stops polling and clears the reader flag first, then waits one timer interval and pumps
        ''' pending messages. Closing the socket ends a blocking Receive with an exception that the
        ''' reader catches, and the listener is stopped last.
        ''' </summary>
        Public Sub stopAll()
            t.Stop()
            controlReaderRunning = False
            Threading.Thread.Sleep(t.Interval)
            Application.DoEvents()
            If (clientSocket IsNot Nothing) Then clientSocket.Close()
            Me.Stop()
        End Sub
        ''' <summary>
        ''' Returns once a connection has been accepted or quit becomes True: the first loop waits
        ''' for the timer to run, and the second waits for the tick to stop it. Pumping messages
        ''' lets the Windows Forms timer fire while this loops on the UI thread. quit is read on
        ''' every pass, so setting it from a handler that runs during DoEvents ends the wait.
        ''' </summary>
        Public Sub WaitForConnection(ByRef quit As Boolean, Optional intervalms As Integer = 300)
            Do Until listening OrElse quit
                Threading.Thread.Sleep(intervalms)
                Application.DoEvents()
            Loop
            Do While listening AndAlso Not quit
                Threading.Thread.Sleep(intervalms)
                Application.DoEvents()
            Loop
        End Sub


    End Class
End Namespace
