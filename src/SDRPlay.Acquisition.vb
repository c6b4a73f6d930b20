''' <summary>
''' The two runs the form starts: Integrating (FD->RSS, FD->SPS, FD->SID) and Streaming (FD->SPS,
''' TD->file). Both run on the UI thread, pump messages while they read, and leave the receiver
''' stopped.
''' </summary>
Partial Public Class SDRPlay

    Public ServerPort As Integer = 8888

    Private ibuf As Short(), qbuf As Short(), iq As Short()
    Private lastpump As Date

    ''' <summary>
    ''' Frequency-ordered channel j lies at frequency + (j - N/2) * SampleRate / N. Sets
    ''' recordindexstart and recordindexend for the range and returns the channel count.
    ''' </summary>
    Private Function SetRecordRange(lower As Double, higher As Double) As Integer
        Dim df As Double = SampleRate / N
        recordindexstart = Math.Max(0, Math.Min(N - 1, CInt(Math.Round((lower - frequency) / df)) + N \ 2))
        recordindexend = Math.Max(recordindexstart, Math.Min(N - 1, CInt(Math.Round((higher - frequency) / df)) + N \ 2))
        Return recordindexend - recordindexstart + 1
    End Function

    ''' <summary>
    ''' Frequency of frequency-ordered channel j.
    ''' </summary>
    Private Function ChannelFrequency(j As Double) As Double
        Return frequency + (j - N \ 2) * SampleRate / N
    End Function

    ''' <summary>
    ''' Puts an FFT power spectrum (bin 0 at the centre frequency) in frequency order, cuts it to
    ''' the recorded channels and, with LogScale, turns it into dB.
    ''' </summary>
    Private Function RecordedChannels(power As Double()) As Double()
        Dim res(recordindexend - recordindexstart) As Double
        For j As Integer = recordindexstart To recordindexend
            Dim p As Double = power((j + N \ 2) Mod N)
            res(j - recordindexstart) = If(LogScale, RSS.RSSBase.dB(CSng(p)), p)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Prepares the frame buffers and the spectral processing for a run.
    ''' </summary>
    Private Sub StartRun(inttime As Double, threads As Integer, Optional tapspath As String = Nothing)
        do_exit = False
        ReDim ibuf(N - 1), qbuf(N - 1), iq(N2 - 1)
        spec = New SpectralProcessing(N, threads, inttime, k, 4, tapspath)
        spec.WindowFlag = windowflag
        lastpump = Now
    End Sub

    Private Sub EndRun()
        If spec IsNot Nothing Then spec.close()
        spec = Nothing
        SafeShutdown("end of run")
    End Sub

    ''' <summary>
    ''' Reads one frame of N complex samples into frames as interleaved int16 I/Q (4 bytes a
    ''' sample) at frame index index, retrying a failed read up to retries times, pause seconds
    ''' apart. Returns False when the run must end: stop requested, receiver shut down, or the
    ''' retries are spent.
    ''' </summary>
    Private Function ReadFrame(frames As Byte(), index As Integer, ByRef stopflag As Boolean, pause As Double) As Boolean
        Dim sampleNum As UInteger, grChanged, rfChanged, fsChanged As Integer
        Dim attempt As Integer = 0
        If Now.Subtract(lastpump).TotalMilliseconds > 50 Then
            Application.DoEvents()
            lastpump = Now
        End If
        Do
            If stopflag OrElse do_exit Then Return False
            If ReadOnePacketInto(ibuf, qbuf, sampleNum, grChanged, rfChanged, fsChanged) Then Exit Do
            attempt += 1
            If attempt > retries Then
                If statuscallback IsNot Nothing Then statuscallback("SDRPlay - no samples from the receiver.")
                Return False
            End If
            Dim wait As Date = Now.AddSeconds(pause)
            Do While Now < wait AndAlso Not (stopflag OrElse do_exit)
                Threading.Thread.Sleep(10)
                Application.DoEvents()
            Loop
        Loop
        For i As Integer = 0 To N - 1
            iq(2 * i) = ibuf(i)
            iq(2 * i + 1) = qbuf(i)
        Next
        Buffer.BlockCopy(iq, 0, frames, index * N * 4, N * 4)
        Return True
    End Function

    ''' <summary>
    ''' A fixed-size SPS record of the recorded channels, with the range's centre and span in Hz.
    ''' </summary>
    Private Function NewSpsWriter(spectra As Integer, channels As Integer, circular As Boolean) As RSS.SPSWriter
        Dim w As New RSS.SPSWriter(Math.Max(1, spectra), channels, circular, c)
        w.freqcent = 0.5 * (ChannelFrequency(recordindexstart) + ChannelFrequency(recordindexend))
        w.freqspan = ChannelFrequency(recordindexend) - ChannelFrequency(recordindexstart)
        w.dateobs = Date.UtcNow
        Return w
    End Function

    Private Sub WriteSps(w As RSS.SPSWriter, obsdata As ObservatoryData.observatory, datapath As String)
        w.dateend = Date.UtcNow
        w.export(obsdata, RSS.RSSBase.datafilename(datapath, w.dateobs))
    End Sub

    ''' <summary>
    ''' Integrates the power spectra of all frames in inttime seconds and hands each integrated
    ''' spectrum to the sink: RSS (an RSSServer on ServerPort), SPS (files of recordtime seconds) or
    ''' File (SID band powers of the observatory's chosen transmitters). input is the legacy
    ''' antenna value; the antenna chosen before the run stays.
    ''' </summary>
    Public Sub Integrating(inttime As Double, lowerfs As Double, higherfs As Double, ByRef stopflag As Boolean, pfb As Boolean, ByRef bgs As Boolean,
                           recordtime As Double, obs As ObservatoryData, input As mir_sdr_RSPII_AntennaSelectT, sink As DataSinkType,
                           retriesin As Integer, datapath As String, tapspath As String, retrypause As Double)
        datasink = sink
        retries = retriesin
        k = If(pfb, 4, 1)
        Dim channels As Integer = SetRecordRange(lowerfs, higherfs)
        Dim framecount As Integer = Math.Max(k, CInt(inttime * SampleRate / N))
        Dim server As RSS.RSSServer = Nothing
        Dim sps As RSS.SPSWriter = Nothing
        Dim sid As IO.StreamWriter = Nothing, sidstart As Date
        Dim background As Double() = Nothing, bgcount As Integer = 0
        Dim spectra As Long = 0
        Try
            ' One processing slot: run hands back the spectrum of the frames it was given.
            StartRun(inttime, 1, tapspath)
            Dim frames(framecount * N * 4 - 1) As Byte, sum(N - 1) As Double
            If datasink = DataSinkType.RSS Then
                server = New RSS.RSSServer(ServerPort, channels, SampleRate / N, 0.5 * (ChannelFrequency(recordindexstart) + ChannelFrequency(recordindexend)), 0, RSS.ReceiverType.SingleReceiver, RSSOutputDepth)
                server.ControlCommandHandler = ControlCommandHandler
                If statuscallback IsNot Nothing Then statuscallback(sprintf("Waiting for an RSS client on port %d ...", ServerPort))
                server.WaitForConnection(stopflag)
                If stopflag OrElse do_exit Then Return
            End If
            _api3.SetConsumeEnabled(True)
            Do
                For f As Integer = 0 To framecount - 1
                    If Not ReadFrame(frames, f, stopflag, retrypause) Then Exit Do
                Next
                Dim s As Double() = RecordedChannels(spec.run(frames, sum))
                If bgs Then
                    If bgcount < backgroundaveragecount Then
                        If bgcount = 0 Then ReDim background(channels - 1)
                        For j As Integer = 0 To channels - 1
                            background(j) += s(j) / backgroundaveragecount
                        Next
                        bgcount += 1
                    Else
                        For j As Integer = 0 To channels - 1
                            s(j) -= background(j)
                        Next
                    End If
                Else
                    bgcount = 0
                End If
                spectra += 1
                Select Case datasink
                    Case DataSinkType.RSS
                        Try
                            server.spectrum(Offset, RSSScale) = s
                        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is Net.Sockets.SocketException
                            If statuscallback IsNot Nothing Then statuscallback("RSS client disconnected.")
                            Exit Do
                        End Try
                    Case DataSinkType.SPS
                        If sps Is Nothing Then sps = NewSpsWriter(CInt(recordtime / inttime), channels, False)
                        sps.spectrum(Offset, RSSScale) = s
                        If sps.isfull Then WriteSps(sps, obs.data, datapath) : sps = Nothing
                    Case Else
                        If sid IsNot Nothing AndAlso Date.UtcNow.Subtract(sidstart).TotalSeconds >= recordtime Then sid.Close() : sid = Nothing
                        If sid Is Nothing Then
                            sidstart = Date.UtcNow
                            sid = New IO.StreamWriter(RSS.RSSBase.datafilename(datapath, sidstart, ".csv"))
                            sid.WriteLine("# UTC, " & obs.sidstations())
                        End If
                        sid.WriteLine(SIDLine(s, obs.sidfreqlist(), obs.sidbg()))
                End Select
                If statuscallback IsNot Nothing Then statuscallback(sprintf("Integrating ... %d spectra", spectra))
            Loop
            ' Written here, not in Finally: a record whose write failed is not written again, and the first error stands.
            If sps IsNot Nothing Then WriteSps(sps, obs.data, datapath)
        Finally
            If sid IsNot Nothing Then sid.Close()
            If server IsNot Nothing Then server.stopAll()
            EndRun()
        End Try
    End Sub

    ''' <summary>
    ''' One SID line: the UTC time, then for each station {frequency, width in Hz} the mean of the
    ''' channels in its band (the nearest channel when the band is narrower than one), less the
    ''' mean of the background band {low, high in Hz} when one is given.
    ''' </summary>
    Private Function SIDLine(s As Double(), stations As Double()(), bg As Double()) As String
        Dim line As String = Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Dim bgmean As Double = 0
        If bg IsNot Nothing Then bgmean = BandMean(s, bg(0), bg(1))
        For Each st As Double() In stations
            Dim v As Double = BandMean(s, st(0) - st(1) / 2, st(0) + st(1) / 2) - bgmean
            line &= ", " & v.ToString("G6", Globalization.CultureInfo.InvariantCulture)
        Next
        Return line
    End Function

    Private Function BandMean(s As Double(), low As Double, high As Double) As Double
        Dim df As Double = SampleRate / N
        Dim first As Integer = CInt(Math.Ceiling((low - ChannelFrequency(recordindexstart)) / df))
        Dim last As Integer = CInt(Math.Floor((high - ChannelFrequency(recordindexstart)) / df))
        If last < first Then
            first = CInt(Math.Round((0.5 * (low + high) - ChannelFrequency(recordindexstart)) / df))
            last = first
        End If
        first = Math.Max(0, Math.Min(s.Length - 1, first))
        last = Math.Max(first, Math.Min(s.Length - 1, last))
        Dim sum As Double = 0
        For j As Integer = first To last
            sum += s(j)
        Next
        Return sum / (last - first + 1)
    End Function

    ''' <summary>
    ''' Keeps every frame, StreamingDuration frames a record: SPS records of one spectrum a frame,
    ''' or File records of the raw int16 I/Q samples. With TrigThreshold above 0 a record starts
    ''' when a frame's mean power over the recorded range exceeds the mean of the previous
    ''' backgroundaveragecount frames by TrigThreshold dB, and holds the frames before it.
    ''' </summary>
    Public Sub Streaming(ByRef stopflag As Boolean, lower As Double, higher As Double, sink As DataSinkType,
                         status As ToolStripStatusLabel, obsdata As ObservatoryData.observatory, datapath As String)
        datasink = sink
        k = 1
        Dim channels As Integer = SetRecordRange(lower, higher)
        Dim frame(N * 4 - 1) As Byte, power(N - 1) As Double
        Dim sps As RSS.SPSWriter = Nothing
        Dim raw As IO.FileStream = Nothing
        Dim pre As New Queue(Of Byte())
        Dim history As New Queue(Of Double)
        Dim recorded As Long = 0, records As Integer = 0
        circbufTriggerFlag = False
        Try
            StartRun(N / SampleRate, 1)
            _api3.SetConsumeEnabled(True)
            Do While ReadFrame(frame, 0, stopflag, 0.2)
                Dim duration As Long = Math.Max(1, StreamingDuration)
                Dim triggered As Boolean = TrigThreshold <= 0 OrElse circbufTriggerFlag
                Dim s As Double() = Nothing
                If datasink = DataSinkType.SPS OrElse TrigThreshold > 0 Then
                    spec.run(frame, power)
                    s = RecordedChannels(power)
                End If
                ' Every frame joins the history, recorded or not, so a frame is compared with the frames just before it.
                If TrigThreshold > 0 Then
                    Dim mean As Double = 0
                    For j As Integer = recordindexstart To recordindexend
                        mean += power((j + N \ 2) Mod N) / channels
                    Next
                    If history.Count >= Math.Max(1, backgroundaveragecount) Then
                        If Not triggered Then triggered = RSS.RSSBase.dB(CSng(mean / history.Average())) > TrigThreshold
                        history.Dequeue()
                    End If
                    history.Enqueue(mean)
                    circbufTriggerFlag = triggered
                End If
                Dim pretrigger As Long = If(TrigThreshold > 0, duration \ 2, 0)
                If datasink = DataSinkType.SPS Then
                    If sps Is Nothing Then sps = NewSpsWriter(CInt(duration), channels, TrigThreshold > 0) : recorded = 0
                    sps.spectrum(Offset, RSSScale) = s
                    If triggered Then recorded += 1
                    If recorded >= duration - pretrigger Then
                        If sps.circular Then sps.dateobs = Date.UtcNow.AddSeconds(-duration * N / SampleRate)
                        WriteSps(sps, obsdata, datapath)
                        ' A trigger record keeps its writer, which goes on holding the latest frames for the next record.
                        If Not sps.circular Then sps = Nothing
                        recorded = 0 : records += 1 : circbufTriggerFlag = False
                    End If
                Else
                    If triggered Then
                        If raw Is Nothing Then
                            raw = New IO.FileStream(RSS.RSSBase.datafilename(datapath, Date.UtcNow, ".iq"), IO.FileMode.Create)
                            recorded = pre.Count
                            Do While pre.Count > 0
                                Dim b = pre.Dequeue()
                                raw.Write(b, 0, b.Length)
                            Loop
                        End If
                        raw.Write(frame, 0, frame.Length)
                        recorded += 1
                        If recorded >= duration Then raw.Close() : raw = Nothing : records += 1 : circbufTriggerFlag = False
                    End If
                    If pretrigger > 0 Then pre.Enqueue(CType(frame.Clone(), Byte()))
                    If pre.Count > pretrigger Then pre.Dequeue()
                End If
                ' Set only when it changes: setting a label's text for every frame would lay out the strip each time.
                Dim text As String = sprintf("Streaming ... %d records%s", records, If(TrigThreshold > 0 AndAlso Not triggered, ", waiting for trigger", ""))
                If status.Text <> text Then status.Text = text
            Loop
            If sps IsNot Nothing AndAlso recorded > 0 Then WriteSps(sps, obsdata, datapath)
        Finally
            If raw IsNot Nothing Then raw.Close()
            EndRun()
        End Try
    End Sub

End Class
