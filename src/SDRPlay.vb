' Drives an SDRplay receiver through SdrplayApi3Adapter. The constructor stores tuning settings
' and rejects a bandwidth wider than the sample rate. It then starts the adapter with mapped
' bandwidth and IF values and the current gain reduction. After that it checks the sample rate
' against limits that depend on the hardware version the adapter reports, and it stops the device
' again before throwing if the rate is out of range. Bias-T and gain reduction setters forward to
' the adapter only while it is streaming and otherwise just keep the value. Antenna setters always
' forward. SafeShutdown raises do_exit and stops the adapter.
Imports SDRPlay2RSS.SDRPlay
Partial Public Class SDRPlay

    Friend Property ExitRequested As Boolean

    ''' <summary>
    ''' MHz is the divisor that turns the Hz values in the constructor's range error into MHz.
    ''' </summary>
    Private Shared percent As Double = 100
    Private Shared MHz As Double = 1000000

    ''' <summary>
    ''' Set to True by SafeShutdown before the adapter is stopped, even when no adapter exists.
    ''' </summary>
    Public do_exit As Boolean

    'SDRPlay API v3 support
    Private _api3 As SdrplayApi3Adapter = Nothing
    ''' <summary>
    ''' Gates every adapter call in the constructor and in the BiasT, SupportsBiasT and
    ''' GainReduction members; when False the constructor never calls Start.
    ''' </summary>
    Private _useApi3 As Boolean = True

    Public frequency As Double
    Public rfBW As mir_sdr_Bw_MHzT
    Public SampleRate As Double

    ''' <summary>
    ''' Zero IF by default; the constructor maps it through MapIfApi3 before Start.
    ''' </summary>
    Public ifBW As mir_sdr_If_kHzT = mir_sdr_If_kHzT.mir_sdr_IF_Zero
    ''' <summary>
    ''' N is the frame size passed to the constructor; N2 holds twice that, e.g. N = 1024 gives N2 =
    ''' 2048 via the left shift.
    ''' </summary>
    Public N As Integer
    Private N2 As Integer
    ''' <summary>
    ''' Translates the kHz-valued bandwidth into the ordinal enum by matching members; a value that
    ''' is no defined member, such as 2000, falls back to BW_1_536.
    ''' </summary>
    Private Shared Function MapBw(ByVal bw As mir_sdr_Bw_MHzT) As sdrplay_api_Bw_MHzT
        Select Case bw
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_0_200
                Return sdrplay_api_Bw_MHzT.BW_0_200
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_0_300
                Return sdrplay_api_Bw_MHzT.BW_0_300
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_0_600
                Return sdrplay_api_Bw_MHzT.BW_0_600
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_1_536
                Return sdrplay_api_Bw_MHzT.BW_1_536
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_5_000
                Return sdrplay_api_Bw_MHzT.BW_5_000
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_6_000
                Return sdrplay_api_Bw_MHzT.BW_6_000
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_7_000
                Return sdrplay_api_Bw_MHzT.BW_7_000
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_8_000
                Return sdrplay_api_Bw_MHzT.BW_8_000
            Case Else
                Return sdrplay_api_Bw_MHzT.BW_1_536
        End Select
    End Function

    ''' <summary>
    ''' Same member-by-member translation for the IF; any undefined value falls back to ZeroIF.
    ''' </summary>
    Private Shared Function MapIf(ByVal [if] As mir_sdr_If_kHzT) As sdrplay_api_If_kHzT
        Select Case [if]
            Case mir_sdr_If_kHzT.mir_sdr_IF_Zero
                Return sdrplay_api_If_kHzT.ZeroIF
            Case mir_sdr_If_kHzT.mir_sdr_IF_0_450
                Return sdrplay_api_If_kHzT.IF_0_450
            Case mir_sdr_If_kHzT.mir_sdr_IF_1_620
                Return sdrplay_api_If_kHzT.IF_1_620
            Case mir_sdr_If_kHzT.mir_sdr_IF_2_048
                Return sdrplay_api_If_kHzT.IF_2_048
            Case Else
                Return sdrplay_api_If_kHzT.ZeroIF
        End Select
    End Function

    Public r As mir_sdr_ErrT
    Public recordindexstart As Integer  'index within NTransfer buffer at which to start recording
    Public recordindexend As Integer    'index within NTransfer buffer at which to stop recording
    Public k As Integer = 1
    Public samplesperpacket As Integer
    Public datasink As DataSinkType
    Public Enum DataSinkType
        None = 0
        File = 1
        RSS = 2
        SPS = 3
        FITS = 4
        SID = 5
    End Enum

    Public Offset As Double = 0.1
    Public RSSScale As Double = 1
    Public RSSOutputDepth As RSS.RSSOutputBits = RSS.RSSOutputBits.twelvebit
    Private Const c As RSS.ColorRes = RSS.ColorRes.twelvebit

    'Parameters for triggering.
    Public TrigThreshold As Single = 0.0F
    Public backgroundaveragecount As Integer = 10
    Public StreamingDuration As Long = 40000

    Public circbufTriggerFlag As Boolean = False
    Public LogScale As Boolean = False

    Private spec As SpectralProcessing

    Private windowflag As Boolean
    ''' <summary>
    ''' The setter keeps the value and pushes it into spec only when spec exists, so a value set
    ''' earlier stays in windowflag alone.
    ''' </summary>
    Public Property winflag As Boolean
        Get
            Return windowflag
        End Get
        Set(value As Boolean)
            windowflag = value
            If spec IsNot Nothing Then
                spec.WindowFlag = windowflag
            End If
        End Set
    End Property

    Public Delegate Sub elog(ByVal file As String, ByVal text As String, ByVal append As Boolean, ByVal encoding As System.Text.Encoding)

    ''' <summary>
    ''' Appends one record per exception to the file: a separator with a sortable "s" timestamp, the
    ''' message, the stack trace and, if present, the inner exception's stack trace but not its
    ''' message. The Static delegate and encoding are created once and shared by all calls, and
    ''' write errors propagate to the caller.
    ''' </summary>
    Public Shared Sub log(ByVal ex As Exception, Optional ByVal filename As String = "SDRPlay.log")

        Static logger As elog = AddressOf My.Computer.FileSystem.WriteAllText
        Static enc As Text.Encoding = System.Text.Encoding.ASCII
        logger(filename, Now.ToString("s") & " =============================" & vbCrLf, True, enc)
        logger(filename, ex.Message & vbCrLf, True, enc)
        logger(filename, ex.StackTrace & vbCrLf, True, enc)
        If ex.InnerException IsNot Nothing Then
            logger(filename, "= = = = = = = = = = = = = = = = = = = = =" & vbCrLf, True, enc)
            logger(filename, ex.InnerException.StackTrace & vbCrLf, True, enc)
        End If

    End Sub

    ''' <summary>
    ''' Filled from the constructor's optional scb argument, so it is Nothing unless a callback was
    ''' given.
    ''' </summary>
    Public statuscallback As changecontroltextdelegate
    Public Delegate Sub changecontroltextdelegate(ByVal text As String)

    Public ControlCommandHandler As Func(Of String, String)

    Public hwver As Byte

    Private biasTEnabled As Boolean = False
    Private SwitchedAntennas As Boolean
    Public switchedpausesamples As Integer = 150000

    Public retries As Integer = 1


    ''' <summary>
    ''' Reads one packet from the adapter with a timeout argument of 1000, filling the buffers and
    ''' the ByRef sample number and change flags. Returns True only when the adapter reports
    ''' sdrplay_api_Success.
    ''' </summary>
    Private Function ReadOnePacketInto(ibuf As Short(), qbuf As Short(), ByRef sampleNum As UInteger, ByRef grChanged As Integer, ByRef rfChanged As Integer, ByRef fsChanged As Integer) As Boolean
        If _api3.ReadPacket(ibuf, qbuf, sampleNum, grChanged, rfChanged, fsChanged, 1000) <> SdrplayApi3Adapter.sdrplay_api_ErrT.sdrplay_api_Success Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Any exception from StopAndCleanup is swallowed so shutdown continues; do_exit is set first
    ''' so it holds even when _api3 is Nothing.
    ''' </summary>
    Public Sub SafeShutdown(where As String)
        ' Set exit flag and uninitialize API v3
        do_exit = True
        If _api3 IsNot Nothing Then
            Try
                _api3.StopAndCleanup(Nothing)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Field initializers run before this body, so gr is already 40 when GainReduction is read for
    ''' Start. Argument checks are split: bandwidth before Start, sample rate after it, because the
    ''' limits depend on hwver.
    ''' </summary>
    Public Sub New(frequencyin As Double, bw As mir_sdr_Bw_MHzT, samplerateval As Double, framesize As Integer, ant As mir_sdr_RSPII_AntennaSelectT, Optional sa As Boolean = False, Optional scb As changecontroltextdelegate = Nothing, Optional selectedInput As SdrplayApi3Adapter.AntennaPort = SdrplayApi3Adapter.AntennaPort.A, Optional selectedTuner As SdrplayApi3Adapter.sdrplay_api_TunerSelectT = SdrplayApi3Adapter.sdrplay_api_TunerSelectT.sdrplay_api_Tuner_A)
        SwitchedAntennas = sa
        ' Initialize API v3 adapter with custom API path
        _api3 = New SdrplayApi3Adapter("C:\Program Files\SDRplay\API\x86\sdrplay_api.dll")

        frequency = frequencyin
        rfBW = bw
        SampleRate = samplerateval

        statuscallback = scb
        N = framesize
        ' N2 = N * 2 via a left shift; e.g. N = 512 gives N2 = 1024.
        N2 = N << 1
        GainMap = GainMapSettings.newset
        LNA = EnableDisable.disable

        ' rfBW is in kHz, so 1000 converts it to Hz. BW_8_000 needs at least 8 MHz sample rate.
        ' This check throws before Start, so the device is never started with these settings.
        If bw * 1000.0 > SampleRate Then
            Throw New ArgumentException("SDRPlay.constructor - bandwidth > sample rate")
        End If

        If _useApi3 Then
            ' _api3 was assigned at the top of the constructor, so this branch only recreates it
            ' if that assignment left it Nothing.
            If _api3 Is Nothing Then
                _api3 = New SdrplayApi3Adapter("C:\Program Files\SDRplay\API\x86\sdrplay_api.dll")
            End If

            Dim bw3 = MapBwApi3(rfBW)
            Dim if3 = MapIfApi3(ifBW)
            ' GainReduction here returns the field default of 40, because the setter has not run
            ' yet.
            _api3.Start(SampleRate, frequency, bw3, if3, GainReduction, selectedTuner, True, selectedInput)
            ' Both values are read only after Start, so they describe the device Start selected.
            samplesperpacket = _api3.SamplesPerPacket
            hwver = CByte(_api3.HwVersion)
        End If

        Dim samplerateMin As Double
        Dim samplerateMax As Double
        ' The allowed range is 1 to 12 MHz when hwver is 1 or &HFF, otherwise 2 to 10 MHz. hwver
        ' is known only once Start has selected the device, which is stopped again on a bad rate.
        If hwver = 1 Or hwver = &HFF Then
            samplerateMin = 1000000.0
            samplerateMax = 12000000.0
        Else
            samplerateMin = 2000000.0
            samplerateMax = 10000000.0
        End If
        ' Bounds are inclusive. Example: hwver 2 with samplerateval 12,000,000 exceeds 10,000,000,
        ' so the device is stopped and the message shows 12.0 MHz with limits 2.0 and 10.0 MHz.
        If samplerateval < samplerateMin OrElse samplerateval > samplerateMax Then
            ' The stream started above must be stopped here, since the throw leaves the caller
            ' with no instance to shut down.
            SafeShutdown("sample rate out of range")
            Throw New ArgumentException(
                    sprintf("SDRPlay.constructor - sample rate is out of range: %4.1f MHz (%4.1f MHz < fs < %4.1f MHz)", samplerateval / MHz, samplerateMin / MHz, samplerateMax / MHz))
        End If
    End Sub

    ''' <summary>
    ''' Adapter-side counterpart of MapBw; an undefined input such as 2000 falls back to the 1.536
    ''' MHz bandwidth.
    ''' </summary>
    Private Function MapBwApi3(ByVal bw As mir_sdr_Bw_MHzT) As SdrplayApi3Adapter.sdrplay_api_Bw_MHzT
        Select Case bw
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_0_200 : Return SdrplayApi3Adapter.sdrplay_api_Bw_MHzT.sdrplay_api_BW_0_200
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_0_300 : Return SdrplayApi3Adapter.sdrplay_api_Bw_MHzT.sdrplay_api_BW_0_300
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_0_600 : Return SdrplayApi3Adapter.sdrplay_api_Bw_MHzT.sdrplay_api_BW_0_600
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_1_536 : Return SdrplayApi3Adapter.sdrplay_api_Bw_MHzT.sdrplay_api_BW_1_536
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_5_000 : Return SdrplayApi3Adapter.sdrplay_api_Bw_MHzT.sdrplay_api_BW_5_000
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_6_000 : Return SdrplayApi3Adapter.sdrplay_api_Bw_MHzT.sdrplay_api_BW_6_000
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_7_000 : Return SdrplayApi3Adapter.sdrplay_api_Bw_MHzT.sdrplay_api_BW_7_000
            Case mir_sdr_Bw_MHzT.mir_sdr_BW_8_000 : Return SdrplayApi3Adapter.sdrplay_api_Bw_MHzT.sdrplay_api_BW_8_000
            Case Else : Return SdrplayApi3Adapter.sdrplay_api_Bw_MHzT.sdrplay_api_BW_1_536
        End Select
    End Function

    ''' <summary>
    ''' Adapter-side counterpart of MapIf; undefined inputs fall back to zero IF.
    ''' </summary>
    Private Function MapIfApi3(ByVal ifk As mir_sdr_If_kHzT) As SdrplayApi3Adapter.sdrplay_api_If_kHzT
        Select Case ifk
            Case mir_sdr_If_kHzT.mir_sdr_IF_Zero : Return SdrplayApi3Adapter.sdrplay_api_If_kHzT.sdrplay_api_IF_Zero
            Case mir_sdr_If_kHzT.mir_sdr_IF_0_450 : Return SdrplayApi3Adapter.sdrplay_api_If_kHzT.sdrplay_api_IF_0_450
            Case mir_sdr_If_kHzT.mir_sdr_IF_1_620 : Return SdrplayApi3Adapter.sdrplay_api_If_kHzT.sdrplay_api_IF_1_620
            Case mir_sdr_If_kHzT.mir_sdr_IF_2_048 : Return SdrplayApi3Adapter.sdrplay_api_If_kHzT.sdrplay_api_IF_2_048
            Case Else : Return SdrplayApi3Adapter.sdrplay_api_If_kHzT.sdrplay_api_IF_Zero
        End Select
    End Function

    Public Sub Finalize()
        MyBase.Finalize()
    End Sub


    Public dcc As EnableDisable = EnableDisable.disable
    Public iqc As EnableDisable = EnableDisable.disable
    Private gm As GainMapSettings = GainMapSettings.defaultset

    Public Property DCCorrection As EnableDisable
        Get
        End Get
        Set(value As EnableDisable)
        End Set
    End Property

    Public Property IQCorrection As EnableDisable
        Get
        End Get
        Set(value As EnableDisable)
        End Set
    End Property

    Public Property GainMap As GainMapSettings
        Get
        End Get
        Set(value As GainMapSettings)
        End Set
    End Property

    ''' <summary>
    ''' True only when API v3 is in use, the adapter exists, it is streaming and it reports bias-T
    ''' support; before Start or after shutdown this reads False.
    ''' </summary>
    Public ReadOnly Property SupportsBiasT As Boolean
        Get
            Return _useApi3 AndAlso _api3 IsNot Nothing AndAlso _api3.IsStreaming AndAlso _api3.SupportsBiasT
        End Get
    End Property

    ''' <summary>
    ''' While streaming, the stored flag is True only if the request was True and SetBiasT
    ''' succeeded; a failed enable is stored as False. When not streaming, this setter only keeps
    ''' the value and sends nothing to the device.
    ''' </summary>
    Public Property BiasT As Boolean
        Get
            Return biasTEnabled
        End Get
        Set(value As Boolean)
            ' Apply to API v3 if supported
            If _useApi3 AndAlso _api3 IsNot Nothing AndAlso _api3.IsStreaming Then
                biasTEnabled = _api3.SetBiasT(value) AndAlso value
                Return
            End If
            biasTEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Reads straight from the adapter, which the constructor creates first, so the value reflects
    ''' what Start selected.
    ''' </summary>
    Public ReadOnly Property SelectedTuner As SdrplayApi3Adapter.sdrplay_api_TunerSelectT
        Get
            Return _api3.SelectedTuner
        End Get
    End Property

    ''' <summary>
    ''' Gain reduction store, 40 by default; the GainReduction setter clamps it to 0..59.
    ''' </summary>
    Private gr As Integer = 40

    ''' <summary>
    ''' Unlike BiasT and GainReduction, both directions go to the adapter directly without checking
    ''' whether it is streaming.
    ''' </summary>
    Public Property SelectedAntenna As SdrplayApi3Adapter.AntennaPort
        Get
            Return _api3.ActiveAntenna
        End Get
        Set(value As SdrplayApi3Adapter.AntennaPort)
            _api3.SetAntenna(value)
        End Set
    End Property

    ' Legacy compatibility: API v2 used mir_sdr_RSPII_AntennaSelectT. Map it to SdrplayApi3Adapter.AntennaPort for API v3.
    Public WriteOnly Property Antenna As mir_sdr_RSPII_AntennaSelectT
        Set(value As mir_sdr_RSPII_AntennaSelectT)
            ' HiZ maps to HiZ and ANTENNA_B to B; ANTENNA_A and any other value map to A.
            SelectedAntenna = If(value = mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_HiZ, SdrplayApi3Adapter.AntennaPort.HiZ, If(value = mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_B, SdrplayApi3Adapter.AntennaPort.B, SdrplayApi3Adapter.AntennaPort.A))
        End Set
    End Property
    ''' <summary>
    ''' Converts the kHz-valued enum to Hz, e.g. BW_1_536 gives 1,536,000.
    ''' </summary>
    Public Shared Function bandwidth(ByVal x As mir_sdr_Bw_MHzT) As Double
        Return x * 1000.0
    End Function


    Public Property LNA As EnableDisable
        Get
        End Get
        Set(value As EnableDisable)
        End Set
    End Property

    Public Property GainReduction As Integer
        Get
            Return gr
        End Get
        Set(value As Integer)
            ' Clamps to 0..59, so 75 becomes 59 and -3 becomes 0.
            Dim g As Integer = Math.Max(0, Math.Min(59, value))
            ' Apply gain change to API v3 if streaming
            If _useApi3 AndAlso _api3 IsNot Nothing AndAlso _api3.IsStreaming Then
                ' While streaming, the stored value is whatever SetGainReduction returns, which
                ' can differ from the clamped request.
                gr = _api3.SetGainReduction(g)
                Return
            End If
            gr = g
        End Set
    End Property

    Private lnavar As EnableDisable

End Class
