Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Integrate as a user runs it: a config loaded into the main form, the Integrate button, the
''' stand-in receiver's tone at 27.25 MHz, which is channel 128 of the 193 recorded around 27 MHz.
''' </summary>
Public Class IntegrateTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with the tone at 27.25 MHz,
    ''' even after the SID test moves it, and with no hardware-version variable left from
    ''' ControlsTests.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_TONE_HZ", "27250000")
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_HWVER", Nothing)
    End Sub

    ''' <summary>
    ''' Port 0 lets the OS pick an unused loopback port; the listener stops at once so the run's RSS
    ''' server can bind that number.
    ''' </summary>
    Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>
    ''' NetworkStream.Read may return fewer bytes than asked, so this loops; a return of 0 means the
    ''' peer closed, and throwing then keeps the loop from spinning.
    ''' </summary>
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
        ' The server listens only once the run has started, so refused connections are retried
        ' every 100 ms; after 20 s the When filter lets the SocketException escape.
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
        ' The ASCII header is read a byte at a time up to its fifth '|'; for a header ending "|C
        ' 193|" the fifth field is "C 193", and Substring(2) gives 193.
        While header.Count(Function(ch) ch = "|"c) < 5
            header &= Chr(ReadExactly(s, 1)(0))
        End While
        Dim channels = CInt(header.Split("|"c)(4).Substring(2))
        Dim frames As New List(Of Short())
        Dim replies As New List(Of String)
        Dim sent As Integer = 0
        While replies.Count < commands.Length
            ' A command goes out only after two frames and only when every earlier command has its
            ' reply, so at most one is pending and replies line up with commands.
            If frames.Count >= 2 AndAlso sent = replies.Count Then
                Dim line = Text.Encoding.ASCII.GetBytes("RSSCTL/1|" & commands(sent) & vbLf)
                s.Write(line, 0, line.Length)
                sent += 1
            End If
            Dim start = ReadExactly(s, 2)
            ' Two 0xFE bytes open a reply: bytes 6 and 7 of the next eight give the payload
            ' length, high byte first, and two more bytes are read but kept out of the text, so a
            ' length of 20 reads 22 bytes.
            If start(0) = &HFE AndAlso start(1) = &HFE Then
                Dim head = ReadExactly(s, 8)
                Dim payload = ReadExactly(s, head(6) * 256 + head(7) + 2)
                replies.Add(Text.Encoding.UTF8.GetString(payload, 0, payload.Length - 2))
            Else
                ' Any other pair is the first sample of a frame: the remaining bytes of channels ×
                ' 2 are read, then copied into Int16 values in machine byte order.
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
        ' The run blocks the UI thread inside PerformClick, so the client runs on a pool thread;
        ' Result waits for it and rethrows a client failure wrapped in AggregateException.
        Dim client = Task.Run(Function() RssClient(port, commands))
        Using WhenRunning(form, 30000, AddressOf form.IntegrateButton.PerformClick)
            form.IntegrateButton.PerformClick()
        End Using
        Return client.Result
    End Function

    <Fact>
    Sub IntegrateServesAnRssClient()
        Using form = OpenMainForm()
            ' 30 lies within ATTEN_MAX, so the reply echoes ATTEN=30 and the form's box keeps 30
            ' after the run.
            Dim result = RunRss(form, "5|SET|GR|30")
            Assert.EndsWith("|C 193|", result.Item1)
            ' RssClient sends nothing before two frames, so at least two always arrive.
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
            form.RSS14BitMenuItem.PerformClick()
            Dim result = RunRss(form, "1|HELLO", "2|SET|GR|70", "3|SET|OFFSET|200000", "4|SET|GAIN|0,5", "5|SET|SCALE|0.5",
                                 "6|SET|FREQ|1", "7|GET", "8|RESTORE", "9|BOGUS", "10|HELLO", "11|RESTORE")
            Assert.Contains("|A 16383|", result.Item1)
            Dim replies = result.Item3
            Assert.Equal("1|OK|CONTROL=1|BRIDGE=SDRPlay2RSS|VERSION=2.0.1", replies(0))
            ' 70 is above ATTEN_MAX 59 and is clamped to 59, not refused.
            Assert.Equal("2|OK|ATTEN=59|OFFSET=0|GAIN=0.01|ATTEN_MIN=0|ATTEN_MAX=59", replies(1))
            Assert.Equal("3|ERROR|OFFSET_OUT_OF_RANGE", replies(2))
            ' "0,5" uses a decimal comma and is refused as a number; the GAIN=0.5 in reply 5 comes
            ' from SCALE.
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
            Dim result = RunSps(form, 1500)
            ' naxis2 is the channel count of each spectrum.
            Assert.Equal(193, CInt(result.Item1.naxis2))
            Assert.InRange(result.Item2.Count, 5, 40)
            For Each s In result.Item2
                ' SPS spectra keep frequency order, lowest first, so the tone stays at index 128,
                ' unlike the reversed RSS frames.
                Assert.Equal(128, Array.IndexOf(s, s.Max()))
            Next
        End Using
    End Sub

    ''' <summary>Integrate in FD->SPS for ms milliseconds; the spectra of the file written.</summary>
    Shared Function RunSps(form As SDRPlay2RSS, ms As Integer, ParamArray tagsAndValues As String()) As Tuple(Of RSS.SPSReader, List(Of Short()))
        Dim folder = NewFolder()
        Configure(form, folder, {"intdatasinkbox", "1"}.Concat(tagsAndValues).ToArray())
        Using WhenRunning(form, ms, AddressOf form.IntegrateButton.PerformClick)
            form.IntegrateButton.PerformClick()
        End Using
        ' Single fails unless the run left exactly one .sps file anywhere under the folder.
        Dim reader As New RSS.SPSReader(Directory.GetFiles(folder, "*.sps", SearchOption.AllDirectories).Single())
        Dim spectra As New List(Of Short())
        ' naxis1 is the number of spectra; each spectrum() call returns the next as Int16 values.
        For n As Integer = 1 To reader.naxis1
            spectra.Add(reader.spectrum())
        Next
        reader.close()
        Return Tuple.Create(reader, spectra)
    End Function

    <Fact>
    Sub RecordRangeCutsChannelsInFrequencyOrder()
        Using form = OpenMainForm()
            ' 26.9 to 27.3 MHz: channels 115 to 166 of 256 in frequency order, the tone at 160.
            Dim result = RunSps(form, 1000, "recordrange", "26.9;27.3")
            ' SetRecordRange rounds −100 kHz / 7812.5 Hz = −12.8 to −13 and 300 kHz / 7812.5 Hz =
            ' 38.4 to 38, both offset by 128, so 166 − 115 + 1 = 52.
            Assert.Equal(52, CInt(result.Item1.naxis2))
            ' freqcent ∓ freqspan / 2 gives back the first and last recorded channel frequencies,
            ' as NewSpsWriter derives them.
            Assert.Equal(27000000.0 + (115 - 128) * 7812.5, result.Item1.freqcent - result.Item1.freqspan / 2, 0)
            Assert.Equal(27000000.0 + (166 - 128) * 7812.5, result.Item1.freqcent + result.Item1.freqspan / 2, 0)
            For Each s In result.Item2
                ' Index 45 is channel 160: 250 kHz / 7812.5 Hz = 32 above centre channel 128.
                Assert.Equal(160 - 115, Array.IndexOf(s, s.Max()))
            Next
        End Using
    End Sub

    <Fact>
    Sub BackgroundIsTheMeanOfTheFirstSpectraAndIsSubtracted()
        Using form = OpenMainForm()
            Dim spectra = RunSps(form, 1500, "backgroundaverageenable", "True", "backgroundaveragecount", "3").Item2
            Assert.True(spectra.Count > 6)
            ' Integrating adds each of the first three spectra into the background unsubtracted;
            ' from the fourth on, the finished mean is subtracted.
            For i As Integer = 0 To spectra.Count - 1
                ' Log scale, scale 0.01: the tone is about 60 dB, 2500 before; after it, near 0 dB.
                If i < 3 Then Assert.InRange(spectra(i)(128), 2000, 3000) Else Assert.InRange(spectra(i).Max(), 0, 150)
            Next
            ' Background subtraction is off again after the run.
            Assert.False(form.BackgroundSubtractionToolStripMenuItem.Checked)
        End Using
    End Sub

    <Fact>
    Sub BgRefreshTakesANewBackground()
        Using form = OpenMainForm()
            ' The tone rises by 20 dB, then Bg refresh takes it into the background.
            WhenRunning(form, 700, Sub()
                                       ' Each click lowers the gain reduction by one, like the 41
                                       ' to 40 step in ControlsTests; this action does not stop
                                       ' the run, which RunSps ends.
                                       For i As Integer = 1 To 20
                                           form.GainDownButton.PerformClick()
                                       Next
                                       form.BgRefresh.PerformClick()
                                   End Sub)
            Dim spectra = RunSps(form, 2500, "backgroundaverageenable", "True", "backgroundaveragecount", "3").Item2
            Dim tone = spectra.Select(Function(s) CInt(s(128))).ToList()
            ' 20 dB at scale 0.01 is about 800 until the new background is complete.
            Assert.Contains(tone.Skip(3), Function(v) v > 600)
            ' The last five must be back near 0, once the background retaken after the refresh
            ' holds the louder tone.
            Assert.All(tone.Skip(tone.Count - 5), Sub(v) Assert.InRange(v, 0, 150))
        End Using
    End Sub

    <Fact>
    Sub LinearScaleGivesPower()
        Using form = OpenMainForm()
            ' The tone's power per channel is 80^2 * 256 = 1.6e6, the noise's 128: scaled by 1e-7 * 4095.
            For Each s In RunSps(form, 1000, "logscale", "False", "rssscale", "1E-07").Item2
                ' 1.6e6 × 1e-7 × 4095 ≈ 655, inside 400 to 1000.
                Assert.InRange(s(128), 400, 1000)
                ' Noise gives 128 × 1e-7 × 4095 ≈ 0.05, which rounds to 0; the 97th smallest of
                ' 193 values is the median, so at least half the channels are 0.
                Assert.Equal(0, s.OrderBy(Function(v) v).ElementAt(96))
            Next
        End Using
    End Sub

    <Fact>
    Sub PolyphaseFilterBankUsesTheTapsFile()
        Using form = OpenMainForm()
            ' filterbank True makes Integrating set k to 4, so each spectrum takes at least four
            ' frames, with taps loaded from the working directory.
            For Each s In RunSps(form, 1000, "filterbank", "True", "filtertapspath", Directory.GetCurrentDirectory()).Item2
                Assert.Equal(128, Array.IndexOf(s, s.Max()))
            Next
            Assert.True(form.PolyphaseFilterBankToolStripMenuItem.Checked)
        End Using
    End Sub

    <Fact>
    Sub MissingTapsFileEndsTheRunWithAMessage()
        Using form = OpenMainForm()
            ' An empty new folder holds no taps file, so the run ends on its own and PerformClick
            ' returns with no stop needed.
            Configure(form, NewFolder(), "intdatasinkbox", "1", "filterbank", "True", "filtertapspath", NewFolder())
            form.IntegrateButton.PerformClick()
            Assert.Equal("SDRPlay2RSS.Integrate - System.IO.FileNotFoundException", form.StatusText.Text)
            Assert.Equal("Integrate", form.IntegrateButton.Text)
            Assert.True(form.StreamingButton.Enabled)
        End Using
    End Sub

    <Fact>
    Sub ARunThatFailsToWriteItsRecordLeavesTheReceiverFreeForTheNext()
        Using form = OpenMainForm()
            ' 0.1 s records make CInt(recordtime / inttime) small (at least 1), so a record fills
            ' and its write is tried early.
            Configure(form, NewFolder(), "intdatasinkbox", "1", "integraterecordtime", "0.1")
            ' No observatory defined: the first full record's header cannot be written.
            CType(GetPrivate(form, "obs"), ObservatoryData).data = New ObservatoryData.observatory()
            form.IntegrateButton.PerformClick()
            Assert.Equal("SDRPlay2RSS.Integrate - System.NullReferenceException", form.StatusText.Text)
            ' With 10 s records none fills in 1 s, so the file comes from the partial record
            ' Integrating writes after its loop; it appears only if the failed run released the
            ' receiver.
            Assert.NotEmpty(RunSps(form, 1000, "integraterecordtime", "10").Item2)
        End Using
    End Sub

    <Fact>
    Sub AStartThatFailsLeavesTheReceiverAndTheButtonsFree()
        Using form = OpenMainForm()
            Configure(form, NewFolder(), "intdatasinkbox", "1")
            ' "x" in either box cannot be parsed, so the start fails; each time the device must be
            ' gone and Stream enabled before the text is restored.
            For Each box In {form.RSSScaleBox, form.RecordRangeBox}
                Dim text = box.Text
                box.Text = "x"
                Using WhenRunning(form, 500, AddressOf form.IntegrateButton.PerformClick)
                    form.IntegrateButton.PerformClick()
                End Using
                Assert.StartsWith("SDRplay API 3 - ", form.StatusText.Text)
                Assert.Null(GetPrivate(form, "device"))
                Assert.True(form.StreamingButton.Enabled)
                box.Text = text
            Next
            ' Stream frees the receiver the same way.
            form.RSSScaleBox.Text = "x"
            ' Stream with the same bad scale must free the receiver too, which the SPS run after
            ' it proves.
            form.StreamingButton.PerformClick()
            form.RSSScaleBox.Text = "0.01"
            Assert.NotEmpty(RunSps(form, 1000).Item2)
        End Using
    End Sub

    <Fact>
    Sub RssHeaderCarriesACentreAboveTwoGigahertz()
        ' 2.5e9 is above Int32.MaxValue, 2147483647, so the F field shows the centre kept in full;
        ' S 4000 equals (5 − 1) × 1000.
        Dim server As New RSS.RSSServer(FreePort(), 5, 1000, 2500000000.0)
        Try
            Assert.StartsWith("F 2500000000|S 4000|", server.IntroString())
        Finally
            server.stopAll()
        End Try
    End Sub

    <Fact>
    Sub FilterTapsAndWindowsKeepTheirShape()
        ' Two rows of 8 taps: the largest in size, -3, scales to -1.5 and keeps its sign.
        Dim taps As String = Path.Combine(NewFolder(), "taps.fcf")
        File.WriteAllText(taps, String.Join(vbLf, Enumerable.Repeat("%", 16)) & vbLf & "Numerator:" & vbLf &
                          String.Join(vbLf, {"1", "-3", "1", "1", "1", "1", "1", "1", "1", "1", "1", "1", "1", "1", "1", "0.5"}) & vbLf)
        Dim spec As New SpectralProcessing(8, 1, 0.1)
        Dim h = spec.LoadFilterTaps(taps, 2, 8)
        spec.close()
        Assert.Equal(-1.5, h(0)(1))
        ' The last tap, 0.5, is the eighth of the second row and is halved like the −3, to 0.25.
        Assert.Equal(0.25, h(1)(7))
        ' Hamming and flat top weigh the middle of the block most.
        For Each type In {WindowFunctions.wfType.Hamming, WindowFunctions.wfType.FlatTop}
            Dim w = New WindowFunctions(8, type) * {1.0, 1.0, 1.0, 1.0, 1.0, 1.0, 1.0, 1.0}
            ' IndexOf returns the first maximum, so 4 rather than 3 means the weight peaks at
            ' index N/2 alone.
            Assert.Equal(4, Array.IndexOf(w, w.Max()))
        Next
    End Sub

    <Fact>
    Sub IntegrateWritesSidLinesForTheChosenStations()
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_TONE_HZ", "60000")
        Using form = OpenMainForm()
            Dim folder = NewFolder()
            ' intdatasinkbox 2 selects FD->SID, the File sink that Integrating turns into CSV
            ' lines of band means.
            Configure(form, folder, "intdatasinkbox", "2", "centerfrequency", "1", "recordrange", "2")
            WhenRunning(form, 1500, AddressOf form.IntegrateButton.PerformClick)
            form.IntegrateButton.PerformClick()
            Dim files = Directory.GetFiles(folder, "*.csv", SearchOption.AllDirectories)
            Assert.Single(files)
            Dim lines = File.ReadAllLines(files(0))
            Assert.Equal("# UTC, NWC, MSF", lines(0))
            Assert.InRange(lines.Length, 5, 40)
            For Each line In lines.Skip(1)
                Dim v = line.Split(","c)
                ' Each line holds a UTC time and one value per station; both subtract the same
                ' background mean, so it cannot change which one is larger.
                Assert.Equal(3, v.Length)
                ' MSF at 60 kHz carries the tone, NWC at 19.8 kHz only noise.
                Assert.True(CDbl(v(2)) > CDbl(v(1)) + 10, line)
            Next
        End Using
    End Sub
End Class
