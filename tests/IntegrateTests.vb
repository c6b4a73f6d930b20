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
    ''' An RSS client: reads the header and two frames, sends control lines one by one, reads
    ''' each reply (frames may come between) and leaves.
    ''' </summary>
    Shared Function RssClient(port As Integer, ParamArray commands As String()) As Tuple(Of String, List(Of Short()), List(Of String))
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
        Dim replies As New List(Of String)
        Dim sent As Integer = 0
        While replies.Count < commands.Length
            If frames.Count >= 2 AndAlso sent = replies.Count Then
                Dim line = Text.Encoding.ASCII.GetBytes("RSSCTL/1|" & commands(sent) & vbLf)
                s.Write(line, 0, line.Length)
                sent += 1
            End If
            Dim start = ReadExactly(s, 2)
            If start(0) = &HFE AndAlso start(1) = &HFE Then
                Dim head = ReadExactly(s, 8)
                Dim payload = ReadExactly(s, head(6) * 256 + head(7) + 2)
                replies.Add(Text.Encoding.UTF8.GetString(payload, 0, payload.Length - 2))
            Else
                Dim rest = ReadExactly(s, channels * 2)
                Dim frame(channels - 1) As Short
                Buffer.BlockCopy(start.Concat(rest).ToArray(), 0, frame, 0, channels * 2)
                frames.Add(frame)
            End If
        End While
        c.Close()
        Return Tuple.Create(header, frames, replies)
    End Function

    ''' <summary>Integrate in FD->RSS with an RSS client on a free port.</summary>
    Shared Function RunRss(form As SDRPlay2RSS, ParamArray commands As String()) As Tuple(Of String, List(Of Short()), List(Of String))
        Dim port = FreePort()
        Configure(form, NewFolder(), "intdatasinkbox", "0", "serverport", port.ToString())
        Dim client = Task.Run(Function() RssClient(port, commands))
        Using ClickAfter(form.IntegrateButton, 30000)
            form.IntegrateButton.PerformClick()
        End Using
        Return client.Result
    End Function

    <Fact>
    Sub IntegrateServesAnRssClient()
        Using form = OpenMainForm()
            Dim result = RunRss(form, "5|SET|GR|30")
            Assert.EndsWith("|C 193|", result.Item1)
            Assert.True(result.Item2.Count >= 2)
            For Each frame In result.Item2
                ' Frames go out highest channel first.
                Assert.Equal(192 - 128, Array.IndexOf(frame, frame.Max()))
            Next
            Assert.StartsWith("5|OK|ATTEN=30|", result.Item3(0))
            Application.DoEvents()
            Assert.Equal("Gain reduction (30)", form.GainReductionBox.Text)
        End Using
    End Sub

    <Fact>
    Sub ControlProtocolRules()
        Using form = OpenMainForm()
            Dim replies = RunRss(form, "1|HELLO", "2|SET|GR|70", "3|SET|OFFSET|200000", "4|SET|GAIN|0,5", "5|SET|SCALE|0.5",
                                 "6|SET|FREQ|1", "7|GET", "8|RESTORE", "9|BOGUS", "10|HELLO", "11|RESTORE").Item3
            Assert.Equal("1|OK|CONTROL=1|BRIDGE=SDRPlay2RSS|VERSION=2.0.1", replies(0))
            Assert.Equal("2|OK|ATTEN=59|OFFSET=0|GAIN=0.01|ATTEN_MIN=0|ATTEN_MAX=59", replies(1))
            Assert.Equal("3|ERROR|OFFSET_OUT_OF_RANGE", replies(2))
            Assert.Equal("4|ERROR|INVALID_NUMBER", replies(3))
            Assert.Equal("5|OK|ATTEN=59|OFFSET=0|GAIN=0.5|ATTEN_MIN=0|ATTEN_MAX=59", replies(4))
            Assert.Equal("6|ERROR|UNKNOWN_PARAMETER", replies(5))
            Assert.Equal("7|OK|ATTEN=59|OFFSET=0|GAIN=0.5|ATTEN_MIN=0|ATTEN_MAX=59", replies(6))
            ' RESTORE goes back to the values before the first HELLO; a later HELLO keeps them.
            Assert.Equal("8|OK|ATTEN=40|OFFSET=0|GAIN=0.01|ATTEN_MIN=0|ATTEN_MAX=59", replies(7))
            Assert.Equal("9|ERROR|EXPECTED_SET_PARAMETER_VALUE", replies(8))
            Assert.Equal("11|OK|ATTEN=40|OFFSET=0|GAIN=0.01|ATTEN_MIN=0|ATTEN_MAX=59", replies(10))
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
