Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Integrate as a user runs it: a config loaded into the main form, the Integrate button, the
''' stand-in receiver's tone at 27.25 MHz, which is channel 128 of the 193 recorded around 27 MHz.
''' </summary>
Public Class IntegrateTests
    Public Sub New()
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_TONE_HZ", "27250000")
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_HWVER", Nothing)
    End Sub

    Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Shared Function ReadExactly(s As NetworkStream, count As Integer) As Byte()
        Dim b(count - 1) As Byte, got As Integer = 0
        While got < count
            Dim n = s.Read(b, got, count - got)
            If n <= 0 Then Throw New EndOfStreamException()
            got += n
        End While
        Return b
    End Function

    ''' <summary>
    ''' An RSS client: reads the header and two frames, sends a control line, reads its reply
    ''' (frames may come between) and leaves.
    ''' </summary>
    Shared Function RssClient(port As Integer) As Tuple(Of String, List(Of Short()), String)
        Dim c As New TcpClient()
        Dim deadline = Now.AddSeconds(20)
        Do
            Try
                c.Connect(IPAddress.Loopback, port)
                Exit Do
            Catch ex As SocketException When Now < deadline
                Threading.Thread.Sleep(100)
            End Try
        Loop
        Dim s = c.GetStream()
        Dim header As String = ""
        While header.Count(Function(ch) ch = "|"c) < 5
            header &= Chr(ReadExactly(s, 1)(0))
        End While
        Dim channels = CInt(header.Split("|"c)(4).Substring(2))
        Dim frames As New List(Of Short())
        Dim reply As String = Nothing
        While reply Is Nothing
            If frames.Count = 2 Then
                Dim line = Text.Encoding.ASCII.GetBytes("RSSCTL/1|5|SET|GR|30" & vbLf)
                s.Write(line, 0, line.Length)
            End If
            Dim start = ReadExactly(s, 2)
            If start(0) = &HFE AndAlso start(1) = &HFE Then
                Dim head = ReadExactly(s, 8)
                Dim payload = ReadExactly(s, head(6) * 256 + head(7) + 2)
                reply = Text.Encoding.UTF8.GetString(payload, 0, payload.Length - 2)
            Else
                Dim rest = ReadExactly(s, channels * 2)
                Dim frame(channels - 1) As Short
                Buffer.BlockCopy(start.Concat(rest).ToArray(), 0, frame, 0, channels * 2)
                frames.Add(frame)
            End If
        End While
        c.Close()
        Return Tuple.Create(header, frames, reply)
    End Function

    <Fact>
    Sub IntegrateServesAnRssClient()
        Using form = OpenMainForm()
            Dim port = FreePort()
            Configure(form, NewFolder(), "intdatasinkbox", "0", "serverport", port.ToString())
            Dim client = Task.Run(Function() RssClient(port))
            Using ClickAfter(form.IntegrateButton, 30000)
                form.IntegrateButton.PerformClick()
            End Using
            Dim result = client.Result
            Assert.EndsWith("|C 193|", result.Item1)
            Assert.True(result.Item2.Count >= 2)
            For Each frame In result.Item2
                ' Frames go out highest channel first.
                Assert.Equal(192 - 128, Array.IndexOf(frame, frame.Max()))
            Next
            Assert.StartsWith("5|OK|ATTEN=30|", result.Item3)
            Application.DoEvents()
            Assert.Equal("Gain reduction (30)", form.GainReductionBox.Text)
        End Using
    End Sub

    <Fact>
    Sub IntegrateWritesAnSpsFile()
        Using form = OpenMainForm()
            Dim folder = NewFolder()
            Configure(form, folder, "intdatasinkbox", "1")
            ClickAfter(form.IntegrateButton, 1500)
            form.IntegrateButton.PerformClick()
            Dim files = Directory.GetFiles(folder, "*.sps", SearchOption.AllDirectories)
            Assert.Single(files)
            Dim reader As New RSS.SPSReader(files(0))
            Assert.Equal(193, CInt(reader.naxis2))
            Assert.InRange(reader.naxis1, 5, 40)
            For n As Integer = 1 To reader.naxis1
                Dim s = reader.spectrum()
                Assert.Equal(128, Array.IndexOf(s, s.Max()))
            Next
            reader.close()
        End Using
    End Sub

    <Fact>
    Sub IntegrateWritesSidLinesForTheChosenStations()
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_TONE_HZ", "60000")
        Using form = OpenMainForm()
            Dim folder = NewFolder()
            Configure(form, folder, "intdatasinkbox", "2", "centerfrequency", "1", "recordrange", "2")
            ClickAfter(form.IntegrateButton, 1500)
            form.IntegrateButton.PerformClick()
            Dim files = Directory.GetFiles(folder, "*.csv", SearchOption.AllDirectories)
            Assert.Single(files)
            Dim lines = File.ReadAllLines(files(0))
            Assert.Equal("# UTC, NWC, MSF", lines(0))
            Assert.InRange(lines.Length, 5, 40)
            For Each line In lines.Skip(1)
                Dim v = line.Split(","c)
                Assert.Equal(3, v.Length)
                ' MSF at 60 kHz carries the tone, NWC at 19.8 kHz only noise.
                Assert.True(CDbl(v(2)) > CDbl(v(1)) + 10, line)
            Next
        End Using
    End Sub
End Class
