' Runs a Windows Forms front end for an SDRplay receiver. It builds an SDRPlay object from the
' form's settings, runs either a streaming or an integrating acquisition, and keeps all settings
' in a tag-per-line config file. While no device exists, the form fields hold gain reduction,
' offset, paths and receiver choices. Each start copies them into a new SDRPlay, calls its
' acquisition method, and then copies offset and gain reduction back before setting device to
' Nothing, so device being non-Nothing is what marks a run as active. HandleRssControlCommand lets
' an RSS client read and change gain reduction, offset and scale on the running device; every
' change is marshalled onto the UI thread. Numbers are saved in invariant form and read back
' through a regional-then-invariant parser, so a config written under one locale loads under
' another.
Imports System.Threading


Public Class SDRPlay2RSS
    ''' <summary>
    ''' Unit multipliers: frequencies typed in MHz are multiplied by MHz to get Hz, and the
    ''' bandwidth enum value is divided by kHz so the passband check can compare it, in MHz, with
    ''' the sample rate.
    ''' </summary>
    Private Shared MHz As Double = 1000000.0R
    Private Shared kHz As Double = 1000.0R

    ''' <summary>
    ''' TCP port handed to the device for integrating runs only; loadconfig replaces it from the
    ''' config and turns a stored 0 back into 8888.
    ''' </summary>
    Public ServerPort As Integer = 8888
    ''' <summary>
    ''' Stop request shared with the acquisition calls. The streaming button flips it while busy,
    ''' the integrate stop branch sets it, and both start paths clear it again when a run ends, so
    ''' the next run does not stop at once.
    ''' </summary>
    Private stopflag As Boolean = False
    Private bgcolor As Drawing.Color
    Private device As SDRPlay
    ''' <summary>
    ''' Mirrors the polyphase filter bank menu item and is passed to Integrating; the menu handlers
    ''' keep it and the window-function item from being on together.
    ''' </summary>
    Private pfb As Boolean = False
    ''' <summary>
    ''' Gain reduction and offset as held while idle; each start copies them into the device and
    ''' each finished run reads them back, so saveconfig writes the last values used.
    ''' </summary>
    Private gr As Double = 40.0R
    Private offset As Double = 0.1R
    Private triggerthreshold As Single = 0
    Private backgroundaveragecount As Integer = 10
    ''' <summary>
    ''' Record times in seconds; a start converts them into a frame count from the sample rate and
    ''' frame size.
    ''' </summary>
    Private Streamingrecordtime As Double = 10
    Private Integraterecordtime As Double = 10
    Private StreamingDataPath As String = "."
    Private IntegrateDataPath As String = "."
    Private FilterTapsPath As String = "."
    ''' <summary>
    ''' Busy flags for the two acquisition modes, checked by the observatory menus so observatory
    ''' data is not changed during a run.
    ''' </summary>
    Private streamingbusy As Boolean = False
    Private integratebusy As Boolean = False
    ''' <summary>
    ''' Created with no due time, so it only fires after bgtimerhandler calls Change.
    ''' </summary>
    Private bgtimer As System.Threading.Timer
    Private obs As ObservatoryData
    ''' <summary>
    ''' Set by ProcessStartupArguments when a requested config is missing, and shown in place of
    ''' "Initialized." by Load.
    ''' </summary>
    Private startupError As String = Nothing
    ''' <summary>
    ''' Receiver choices kept across runs; detectedHardware stays 0 until a device reports its
    ''' version, and while it is 0 every antenna menu item is enabled.
    ''' </summary>
    Private selectedInput As SdrplayApi3Adapter.AntennaPort = SdrplayApi3Adapter.AntennaPort.A
    Private selectedTuner As SdrplayApi3Adapter.sdrplay_api_TunerSelectT = SdrplayApi3Adapter.sdrplay_api_TunerSelectT.sdrplay_api_Tuner_A
    Private detectedHardware As Integer = 0
    ''' <summary>
    ''' Restore point for the RSS control protocol: filled by the first HELLO of a run and cleared
    ''' at each start, so RESTORE returns to the values that run had when control began.
    ''' </summary>
    Private controlOriginalCaptured As Boolean = False
    Private controlOriginalAttenuation As Integer
    Private controlOriginalOffset As Double
    Private controlOriginalGain As Double

    ''' <summary>
    ''' Amplitude ratio for 2 dB, 10^(2/20) ≈ 1.2589, used to rescale the RSS scale and offset when
    ''' a gain step is linked.
    ''' </summary>
    Private gainStepFactor As Double = 10 ^ (2 / 20)
    ''' <summary>
    ''' Last config file loaded or saved; Save reuses it and the file dialogs fall back to it when
    ''' cancelled.
    ''' </summary>
    Private filelast As String = Nothing

    ''' <summary>
    ''' Background subtraction state passed to Integrating; bgtimerhandler turns it off for one
    ''' integration time and then restores it from the menu.
    ''' </summary>
    Private bgs As Boolean = False
    ''' <summary>
    ''' Set only when the command line asked for a run and the config file existed; Shown then
    ''' starts integrating.
    ''' </summary>
    Private runimmediate As Boolean = False

    Private Sub SDRPlay2RSS_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Hands the closing event to the ObservatoryData instance so its own closing code runs;
        ' Load makes sure obs exists before the form can close.
        obs.ObservatoryData_FormClosing(Nothing, Nothing)
    End Sub

    Private Sub SDRPlayTest_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Set the look according to Windows dark theme
        DarkTheme.Initialize(Me)

        ' Setting the index fires RFBandwidthBox_SelectedIndexChanged, which fills RecordRangeBox
        ' with the 8 MHz width before any config can replace it.
        RFBandwidthBox.SelectedIndex = 7
        GainReductionBox.Text = sprintf("Gain reduction (%d)", gr)
        OffsetLabel.Text = sprintf("%-3.1f", offset)
        ' Frame size is 1 << (index + 3), so index 5 gives 256.
        FrameSizeBox1.SelectedIndex = 5 ' 2^8
        StrDataSinkBox.SelectedIndex = 0 ' FD->SPS
        IntDataSinkBox.SelectedIndex = 0 ' FD->RSS
        SIDRetriesBox.SelectedIndex = 0
        SIDRetriesBox.Text = "Retries"
        ' In case a config was loaded and saved for a different locale, convert
        ' language-neutral invariant forms to the current Windows regional settings.
        ProcessStartupArguments(Environment.GetCommandLineArgs)
        ' The menus are rebuilt after the startup config may have changed the antenna and tuner
        ' choices.
        UpdateReceiverMenus()
        ' Runs after any config load, so values stored in invariant form are shown in the current
        ' culture; every converted box must hold a number, or LocalizedNumericText throws
        ' FormatException.
        LocalizeNumericTextBoxes()

        ' Covers the case where no config was loaded, because only loadconfig creates obs from an
        ' observatory path.
        If obs Is Nothing Then
            obs = New ObservatoryData(Nothing, "ObservatoryLast.obs")
        End If

        If String.IsNullOrEmpty(startupError) Then
            StatusText.Text = "Initialized."
        Else
            StatusText.Text = startupError
        End If


        'call bgtimehandler after a timer event
        bgtimer = New System.Threading.Timer(AddressOf bgtimerhandler)
    End Sub

    ''' <summary>
    ''' Reads the command line for a config to load and whether to start at once. Accepted forms are
    ''' "-run path", "/run path", "-run:path", "-run=path", "-runpath" and a bare "*.config"
    ''' argument. A later match overrides an earlier path. A missing file reported after a run
    ''' request blocks the auto-start and records startupError; a missing file with no run request
    ''' is ignored and the defaults stay.
    ''' </summary>
    Private Sub ProcessStartupArguments(arguments As String())
        Dim requestedConfigPath As String = Nothing
        Dim runRequested As Boolean = False

        ' Element 0 of GetCommandLineArgs is the program itself, so the scan starts at 1.
        For i As Integer = 1 To arguments.Length - 1
            Dim argument As String = arguments(i).Trim()

            If argument.Equals("-run", StringComparison.OrdinalIgnoreCase) OrElse argument.Equals("/run", StringComparison.OrdinalIgnoreCase) Then
                runRequested = True

                ' The next argument is taken as the path and skipped; a trailing "-run" with
                ' nothing after it leaves the path empty, so the default file is used but the run
                ' request stands.
                If i + 1 < arguments.Length Then
                    requestedConfigPath = arguments(i + 1)
                    i += 1
                End If
            ElseIf argument.StartsWith("-run:", StringComparison.OrdinalIgnoreCase) OrElse argument.StartsWith("-run=", StringComparison.OrdinalIgnoreCase) Then
                runRequested = True
                requestedConfigPath = argument.Substring(5).Trim()
            ElseIf argument.StartsWith("-run", StringComparison.OrdinalIgnoreCase) AndAlso argument.Length > 4 Then
                runRequested = True
                requestedConfigPath = argument.Substring(4).Trim()
            ElseIf System.IO.Path.GetExtension(argument).Equals(".config", StringComparison.OrdinalIgnoreCase) Then
                requestedConfigPath = argument
                runRequested = True
            End If
        Next

        If String.IsNullOrWhiteSpace(requestedConfigPath) Then
            ' ReceiverLast.config is the file FormClosed writes, so without arguments the last
            ' session's settings come back.
            requestedConfigPath = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CurrentDirectory, "ReceiverLast.config")
        End If

        If My.Computer.FileSystem.FileExists(requestedConfigPath) Then
            ' An observatory path failure inside loadconfig raises ApplicationException, which
            ' ends Load.
            filelast = loadconfig(requestedConfigPath)
            runimmediate = runRequested
        ElseIf runRequested Then
            startupError = "Startup configuration not found: " & requestedConfigPath
            runimmediate = False
        End If
    End Sub

    ''' <summary>
    ''' Starts a streaming run on the first click and flips stopflag on any click that arrives while
    ''' streamingbusy is True. A start disables integrating, builds a device from the boxes, copies
    ''' the form fields into it, calls Streaming, and then copies offset and gain reduction back.
    ''' Failures are reported through statustextcallback and written to SDRPlay2RSS.log, and the
    ''' shared cleanup afterwards restores the buttons and shuts down a device left by an exception.
    ''' </summary>
    Private Sub StreamingButton_Click(sender As Object, e As EventArgs) Handles StreamingButton.Click
        Dim bwidth As SDRPlay.mir_sdr_Bw_MHzT
        Dim centerfrequency As Object
        Dim samplerate As Object
        Dim framesize As Integer

        If Not streamingbusy Then
            IntegrateButton.Enabled = False
            IntTimeBox.Enabled = False
            streamingbusy = True
            StatusText.Text = "Streaming ..."
            ' The button's colour is saved so the cleanup can undo the yellow busy marker.
            bgcolor = StreamingButton.BackColor
            StreamingButton.BackColor = Drawing.Color.Yellow
            ' The combo order matches the enum order: index 0 is 0.2 MHz and index 7 is 8 MHz. No
            ' other index is mapped here.
            Select Case RFBandwidthBox.SelectedIndex
                Case 0
                    bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_0_200
                Case 1
                    bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_0_300
                Case 2
                    bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_0_600
                Case 3
                    bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_1_536
                Case 4
                    bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_5_000
                Case 5
                    bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_6_000
                Case 6
                    bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_7_000
                Case 7
                    bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_8_000
            End Select
            ' Pumps messages so the yellow button and status text are drawn before the slower
            ' parsing and device setup.
            Application.DoEvents() 'don't exit on this
            ' The boxes hold MHz, so "1420.405" becomes 1.420405e9 Hz; a box that cannot be parsed
            ' throws FormatException before the Try below.
            centerfrequency = CDbl(ParseDecimal(CenterFrequencyBox.Text)) * MHz
            samplerate = CDbl(ParseDecimal(SampleRateBox.Text)) * MHz
            ' Index 0 gives 8 and index 5 gives 256.
            framesize = 1 << (FrameSizeBox1.SelectedIndex + 3)

            Try
                ' The RSP II antenna argument is fixed at A; the port actually used comes from
                ' selectedInput, passed with the tuner.
                Dim input As SDRPlay.mir_sdr_RSPII_AntennaSelectT = SDRPlay.mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_A


                ' Read as MHz, a passband wider than the sample rate throws ArgumentException; the
                ' matching Catch reports it, and no device is built.
                If bwidth / kHz > samplerate / MHz Then
                    Throw New System.ArgumentException(sprintf("rf passband (%4.2f MHz) > sample rate (%4.2f MHz)", bwidth / kHz, samplerate / MHz))
                End If
                ' The status delegate lets the device report text from its own threads through
                ' statustextcallback, which marshals to the UI thread.
                device = New SDRPlay(centerfrequency, bwidth, samplerate, framesize, input, False, New SDRPlay.changecontroltextdelegate(AddressOf statustextcallback), selectedInput, selectedTuner)
                ' Must follow construction, because it reads the hardware version, antenna and
                ' bias-T support from the live device.
                ConfigureBiasTForActiveDevice()
                device.GainReduction = gr
                device.Offset = offset
                device.backgroundaveragecount = backgroundaveragecount
                device.TrigThreshold = triggerthreshold
                ' Record time × sample rate gives samples, and dividing by the device's frame
                ' length gives frames to record.
                device.StreamingDuration = (Streamingrecordtime * device.SampleRate) / device.N ' in available frames
                device.RSSScale = CDbl(ParseDecimal(RSSScaleBox.Text))
                ' Clearing the capture flag makes the first HELLO of this run set a new restore
                ' point.
                controlOriginalCaptured = False
                device.ControlCommandHandler = AddressOf HandleRssControlCommand
                device.RSSOutputDepth = If(RSS14BitMenuItem.Checked, RSS.RSSOutputBits.fourteenbit, RSS.RSSOutputBits.twelvebit)

                device.LogScale = LogScaleMenuItem.Checked
                device.winflag = StreamWindowingMenuItem.Checked

                'get the 3db range
                Dim high As Double
                ' A single span in MHz sets the recorded width around the centre; text that does
                ' not parse, such as a two-frequency range, falls back to the full sample rate.
                Try
                    high = CDbl(ParseDecimal(RecordRangeBox.Text)) * MHz
                Catch ex As Exception
                    high = samplerate
                End Try
                ' With centre 1420 MHz and a span of 2 MHz, lower is 1419 MHz and higher is 1421
                ' MHz.
                Dim lower As Double = centerfrequency - high / 2 'center of bottom frame
                Dim higher As Double = centerfrequency + high / 2
                Dim datasink As SDRPlay.DataSinkType
                ' Index 0 sends data to SPS and index 1 to files.
                Select Case StrDataSinkBox.SelectedIndex
                    Case 0
                        datasink = SDRPlay.DataSinkType.SPS
                    Case 1
                        datasink = SDRPlay.DataSinkType.File
                    Case Else
                End Select
                Try
                    ' The call gets the stop flag, the band limits, the sink, the status control,
                    ' the observatory data and the output folder; execution continues below only
                    ' after it returns or throws.
                    device.Streaming(stopflag, lower, higher, datasink, StatusText, obs.data, StreamingDataPath)
                    statustextcallback("Done.")
                Catch ex As System.IO.DirectoryNotFoundException
                    ' A missing output folder or an index fault during the run is reported and
                    ' logged, and the outer code still copies the settings back.
                    statustextcallback(Me.GetType.Name + ".Integrate - " + ex.Message)
                    SDRPlay.log(ex, "SDRPlay2RSS.log")
                Catch ex As IndexOutOfRangeException
                    statustextcallback("SDRPlayTest.Streaming - " + ex.Message)
                    SDRPlay.log(ex, "SDRPlay2RSS.log")
                End Try

                ' Values changed during the run, for example by the gain buttons or a remote SET,
                ' become the idle values for the next start and for saveconfig.
                offset = device.Offset
                gr = device.GainReduction
                ' Clearing device before UpdateReceiverMenus re-enables the tuner menu, which
                ' requires an idle receiver.
                device = Nothing
                BiasTCheckBox.Enabled = True
                UpdateReceiverMenus()

            Catch ex As System.IO.IOException
                ' Construction or setup failures are reported with a hint about the observatory
                ' and shown for three seconds before logging; the UI thread is blocked during that
                ' pause.
                statustextcallback(Me.GetType.Name + ".Integrate - " + ex.GetType.ToString + " (define observatory?)")
                Thread.Sleep(3000)
                SDRPlay.log(ex, "SDRPlay2RSS.log")
            Catch ex As NullReferenceException
                statustextcallback(Me.GetType.Name + ".Integrate - " + ex.GetType.ToString + " (define observatory?)")
                Thread.Sleep(3000)
                SDRPlay.log(ex, "SDRPlay2RSS.log")
            Catch ex As ArgumentException
                statustextcallback("SDRPlayTest.Streaming - " + ex.Message)
                SDRPlay.log(ex, "SDRPlay2RSS.log")
            Catch ex As Exception
                statustextcallback("SDRplay API 3 - " + ex.Message)
                SDRPlay.log(ex, "SDRPlay2RSS.log")
            End Try
            ' The cleanup runs after every start attempt, whether it succeeded or failed.
            StreamingButton.BackColor = bgcolor
            IntegrateButton.Enabled = True
            IntTimeBox.Enabled = True
            ' device is still set here only when an exception skipped the normal copy-back, so the
            ' receiver is shut down before the reference is dropped.
            If device IsNot Nothing Then device.SafeShutdown("Streaming failed")
            device = Nothing
            BiasTCheckBox.Enabled = True
            UpdateReceiverMenus()
            stopflag = False
            streamingbusy = False
        Else
            ' A click while streaming toggles the flag rather than setting it, so a second click
            ' clears a stop request that was still pending.
            stopflag = Not stopflag
        End If
    End Sub

    ''' <summary>
    ''' Returns the parsed decimal or throws FormatException naming the text and the current
    ''' culture, so callers report a readable error.
    ''' </summary>
    Public Shared Function ParseDecimal(input As String) As Decimal
        Dim value As Decimal

        If TryParseRegionalDecimal(input, value) Then
            Return value
        End If

        Throw New FormatException(String.Format(Globalization.CultureInfo.CurrentCulture,
                                               "'{0}' is not a valid number for the current regional settings ({1}).",
                                               input, Globalization.CultureInfo.CurrentCulture.Name))
    End Function

    ''' <summary>
    ''' Tries three readings in order and stops at the first success: the current culture, the
    ''' invariant culture, and, when the text has commas but no dot, the text with commas replaced
    ''' by dots. In de-DE "1,5" parses in the first step and "1.5" in the second; in en-US "1,5"
    ''' fails both and is read as 1.5 in the third. Null or blank text returns False, and "1,234.5"
    ''' fails every step.
    ''' </summary>
    Private Shared Function TryParseRegionalDecimal(input As String, ByRef result As Decimal) As Boolean
        If String.IsNullOrWhiteSpace(input) Then
            Return False
        End If

        Dim text As String = input.Trim()

        ' NumberStyles.Float allows no thousands separators, so "1.234" in de-DE fails here
        ' instead of becoming 1234 and is then read as 1.234 by the invariant step.
        If Decimal.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, result) Then
            Return True
        End If

        If Decimal.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, result) Then
            Return True
        End If

        ' The comma swap is tried only when no dot is present, so text that mixes both separators
        ' stays rejected.
        If text.IndexOf(","c) >= 0 AndAlso text.IndexOf("."c) < 0 Then
            Return Decimal.TryParse(text.Replace(","c, "."c),
                                    Globalization.NumberStyles.Float,
                                    Globalization.CultureInfo.InvariantCulture,
                                    result)
        End If

        Return False
    End Function

    Private Shared Function InvariantNumericText(input As String) As String
        ' "G29" drops trailing decimal zeros, so "1420,4050" typed in de-DE is stored as
        ' "1420.405"; text that cannot be parsed throws from ParseDecimal.
        Return ParseDecimal(input).ToString("G29", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function LocalizedNumericText(input As String) As String
        ' Same number, written with the current culture's decimal separator for display.
        Return ParseDecimal(input).ToString("G29", Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Rewrites the numeric boxes in the current culture's format. The five boxes converted first
    ''' must parse, or FormatException propagates. RecordRangeBox is rewritten only when it parses
    ''' as one span, so a two-frequency range is left as typed.
    ''' </summary>
    Private Sub LocalizeNumericTextBoxes()
        CenterFrequencyBox.Text = LocalizedNumericText(CenterFrequencyBox.Text)
        SampleRateBox.Text = LocalizedNumericText(SampleRateBox.Text)
        IntTimeBox.Text = LocalizedNumericText(IntTimeBox.Text)
        OffsetIncrementBox.Text = LocalizedNumericText(OffsetIncrementBox.Text)
        RSSScaleBox.Text = LocalizedNumericText(RSSScaleBox.Text)

        Dim value As Decimal
        If TryParseRegionalDecimal(RecordRangeBox.Text, value) Then
            RecordRangeBox.Text = value.ToString("G29", Globalization.CultureInfo.CurrentCulture)
        End If
    End Sub

    ''' <summary>
    ''' Turns the recorded-range text into start and end frequencies in Hz. A single number is a
    ''' span in MHz centred on centerHz; two numbers are absolute MHz limits and the centre is
    ''' ignored. With centre 1420.405 MHz, "2" gives 1419.405–1421.405 MHz and "1419;1421" gives
    ''' 1419–1421 MHz.
    ''' </summary>
    Private Shared Sub ParseRecordRange(input As String, centerHz As Double,
                                       ByRef startHz As Double, ByRef endHz As Double)
        Dim spanValue As Decimal
        Dim listSeparator As String = Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator
        Dim decimalSeparator As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

        ' The span reading is tried first when the text has no list separator, or when that
        ' separator equals the decimal separator, because then the separator cannot mark two
        ' values. If the span reading fails, the text goes on to splitting.
        If listSeparator = decimalSeparator OrElse Not input.Contains(listSeparator) Then
            If TryParseRegionalDecimal(input, spanValue) Then
                Dim span As Double = CDbl(spanValue) * MHz
                startHz = centerHz - span / 2.0R
                endHz = centerHz + span / 2.0R
                Return
            End If
        End If

        ' Space, semicolon, colon and hyphen always split, so "1419-1421" works. The culture's
        ' list separator is added as well, so under a comma list separator "1,5" is read as 1 MHz
        ' to 5 MHz, not as a span.
        Dim separators As New List(Of Char)(New Char() {" "c, ";"c, ":"c, "-"c})
        For Each separator As Char In listSeparator
            If Not separators.Contains(separator) Then
                separators.Add(separator)
            End If
        Next

        Dim parts() As String = input.Split(separators.ToArray(), StringSplitOptions.RemoveEmptyEntries)
        ' Anything other than exactly two values, such as a single bad number or three values, is
        ' a FormatException.
        If parts.Length <> 2 Then
            Throw New FormatException("The recorded range must be a span or two frequencies separated by the regional list separator, a semicolon, colon, space, or hyphen.")
        End If

        startHz = CDbl(ParseDecimal(parts(0))) * MHz
        endHz = CDbl(ParseDecimal(parts(1))) * MHz
    End Sub

    ''' <summary>
    ''' Starts an integrating run when no device exists, and otherwise treats the click as a stop
    ''' request. The start path checks the record range and passband, builds and configures a
    ''' device, and calls Integrating. After the call returns it copies offset and gain reduction
    ''' back, turns background subtraction off and restores the buttons. The outer Catch frees the
    ''' receiver and the buttons when a start fails outside the inner handlers, for example on an
    ''' unparseable box.
    ''' </summary>
    Private Sub IntegrateButton_Click(sender As Object, e As EventArgs) Handles IntegrateButton.Click
        Dim bwidth As SDRPlay.mir_sdr_Bw_MHzT, centerfrequency, samplerate
        Dim lowerfs As Double, higherfs As Double

        Try 'catch all errors here


            'if device is nothing, shouldn't be integrating
            If device Is Nothing Then
                integratebusy = False
            End If

            If Not integratebusy AndAlso device Is Nothing Then
                integratebusy = True
                ' stopflag is cleared before the run so a stop left over from an earlier run does
                ' not end this one at once.
                stopflag = False
                Application.DoEvents()
                StatusText.Text = "Integrating ..."
                StreamingButton.Enabled = False
                ' Case Else maps any other index, including -1 for no selection, to 8 MHz.
                Select Case RFBandwidthBox.SelectedIndex
                    Case 0
                        bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_0_200
                    Case 1
                        bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_0_300
                    Case 2
                        bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_0_600
                    Case 3
                        bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_1_536
                    Case 4
                        bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_5_000
                    Case 5
                        bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_6_000
                    Case 6
                        bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_7_000
                    Case Else
                        bwidth = SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_8_000
                End Select
                Application.DoEvents() 'don't exit on this
                centerfrequency = CDbl(ParseDecimal(CenterFrequencyBox.Text)) * MHz
                samplerate = CDbl(ParseDecimal(SampleRateBox.Text)) * MHz
                Dim framesize As Integer = 1 << (FrameSizeBox1.SelectedIndex + 3)
                Try
                    ' A bad range is reported, logged and rethrown; the outer Catch then resets
                    ' the buttons and receiver menus.
                    ParseRecordRange(RecordRangeBox.Text, centerfrequency, lowerfs, higherfs)
                Catch ex As Exception
                    statustextcallback(Me.GetType.Name + ".Integrate - " + ex.GetType.ToString)
                    SDRPlay.log(ex, "SDRPlay2RSS.log")
                    Throw
                End Try
                ' Unlike streaming, an oversized passband here only sets the status text; no
                ' device is built and the cleanup below still runs.
                If bwidth / kHz > samplerate / MHz Then
                    StatusText.Text = sprintf("%s.Integrate - rf passband (%4.2f MHz) > sample rate (%4.2f MHz)", Me.GetType.Name, bwidth / kHz, samplerate / MHz)
                Else
                    Dim input As SDRPlay.mir_sdr_RSPII_AntennaSelectT = SDRPlay.mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_A
                    Try
                        device = New SDRPlay(centerfrequency, bwidth, samplerate, framesize, input, False, New SDRPlay.changecontroltextdelegate(AddressOf statustextcallback), selectedInput, selectedTuner)
                        ConfigureBiasTForActiveDevice()
                        device.GainReduction = gr
                        device.Offset = offset
                        device.RSSScale = CDbl(ParseDecimal(RSSScaleBox.Text))
                        ' Only integrating runs get the server port.
                        device.ServerPort = ServerPort
                        controlOriginalCaptured = False
                        device.ControlCommandHandler = AddressOf HandleRssControlCommand
                        device.RSSOutputDepth = If(RSS14BitMenuItem.Checked, RSS.RSSOutputBits.fourteenbit, RSS.RSSOutputBits.twelvebit)
                        device.TrigThreshold = triggerthreshold
                        device.backgroundaveragecount = backgroundaveragecount
                        ' 10 s at 2 MHz with 256-sample frames gives 20,000,000 / 256 = 78125
                        ' frames; CInt rounds any fraction.
                        device.StreamingDuration = CInt((Integraterecordtime * device.SampleRate) / framesize) ' in available frames
                        device.LogScale = LogScaleMenuItem.Checked
                        ' The window flag comes from the integrate menu item, which the streaming
                        ' item mirrors.
                        device.winflag = WindowFunctionMenuItem.Checked

                        device.statuscallback = New SDRPlay.changecontroltextdelegate(AddressOf statustextcallback)

                        bgcolor = IntegrateButton.BackColor
                        IntegrateButton.BackColor = Drawing.Color.Yellow
                        Dim datasink As SDRPlay.DataSinkType
                        ' Index 0 sends data to RSS, 1 to SPS and 2 to files; the order differs
                        ' from the streaming sink box.
                        Select Case IntDataSinkBox.SelectedIndex
                            Case 0
                                datasink = SDRPlay.DataSinkType.RSS
                            Case 1
                                datasink = SDRPlay.DataSinkType.SPS
                            Case 2
                                datasink = SDRPlay.DataSinkType.File
                            Case Else
                        End Select
                        Try
                            device.winflag = WindowFunctionMenuItem.Checked
                            ' The integration time box is parsed again here, so a bad value ends
                            ' in the Catch just below. The observatory object, record time, retry
                            ' index and folders are all passed through unchanged.
                            device.Integrating(CDbl(ParseDecimal(IntTimeBox.Text)), lowerfs, higherfs, stopflag, pfb, bgs, Integraterecordtime, obs, input, datasink, SIDRetriesBox.SelectedIndex, IntegrateDataPath, FilterTapsPath, 0.2)
                            statustextcallback("Done.")
                            ' Background subtraction is unchecked after every completed run, so it
                            ' must be re-enabled for the next one.
                            BackgroundSubtractionToolStripMenuItem.Checked = False
                        Catch ex As Exception
                            statustextcallback(Me.GetType.Name + ".Integrate - " + ex.GetType.ToString)
                            SDRPlay.log(ex, "SDRPlay2RSS.log")
                        End Try
                        ' Remote and button changes made during the run become the idle values, as
                        ' in streaming.
                        offset = device.Offset
                        gr = device.GainReduction
                        device = Nothing
                        BiasTCheckBox.Enabled = True
                        UpdateReceiverMenus()
                    Catch ex As System.IO.IOException
                        statustextcallback(Me.GetType.Name + ".Integrate - " + ex.GetType.ToString + " (define observatory?)")
                        Thread.Sleep(3000)
                        SDRPlay.log(ex, "SDRPlay2RSS.log")
                    Catch ex As NullReferenceException
                        statustextcallback(Me.GetType.Name + ".Integrate - " + ex.GetType.ToString + " (define observatory?)")
                        Thread.Sleep(3000)
                        SDRPlay.log(ex, "SDRPlay2RSS.log")
                    Catch ex As ArgumentException
                        statustextcallback(Me.GetType.Name + ".Integrate - " + ex.GetType.ToString)
                        SDRPlay.log(ex, "SDRPlay2RSS.log")
                    End Try
                End If
                ' This cleanup runs after every start attempt that got past the range parse,
                ' successful or not.
                IntegrateButton.BackColor = bgcolor
                StreamingButton.Enabled = True
                BackgroundSubtractionToolStripMenuItem.Checked = False
                ' The field and the BgRefresh button are reset together so background refresh
                ' cannot be pressed with subtraction off.
                bgs = False 'turn off background
                BgRefresh.Visible = bgs
                stopflag = False
                integratebusy = False
            Else 'stop pushed to stop the integration
                IntegrateButton.BackColor = bgcolor
                StatusText.Text = "Stopping Integration"
                If Not IsNothing(device) Then
                    device.SafeShutdown("Stop Pushed")
                End If
                integratebusy = False
                stopflag = True
            End If
        Catch ex As Exception
            ' Catches failures outside the inner handlers, such as an unparseable centre
            ' frequency, sample rate or scale.
            statustextcallback("SDRplay API 3 - " + ex.Message)
            SDRPlay.log(ex, "SDRPlay2RSS.log")
            ' A start that failed outside the handlers above frees the receiver and the buttons.
            If device IsNot Nothing Then device.SafeShutdown("Integrate failed")
            device = Nothing
            BiasTCheckBox.Enabled = True
            UpdateReceiverMenus()
            IntegrateButton.BackColor = bgcolor
            StreamingButton.Enabled = True
            integratebusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Answers one command of the form "id|COMMAND|parameter|value" with "id|OK|..." or
    ''' "id|ERROR|CODE". Calls from another thread are re-run on the UI thread through a synchronous
    ''' Invoke, so the reply always reflects the device state on the UI side. HELLO sets the restore
    ''' point, GET reports the settings, RESTORE applies the restore point, SAVE queues a config
    ''' save, and SET changes one setting. For example, "7|SET|GR|70" clamps to 59 and replies
    ''' "7|OK|ATTEN=59|...".
    ''' </summary>
    Private Function HandleRssControlCommand(command As String) As String
        If Me.InvokeRequired Then
            Return CStr(Me.Invoke(New Func(Of String, String)(AddressOf HandleRssControlCommand), command))
        End If

        ' An empty command splits into one empty part, giving the reply "|ERROR|MISSING_COMMAND".
        Dim parts = command.Split("|"c)
        Dim requestId = If(parts.Length > 0, parts(0), "0")
        If parts.Length < 2 Then Return requestId & "|ERROR|MISSING_COMMAND"

        ' Every command needs a running receiver, including HELLO, so control only starts after an
        ' acquisition begins.
        If device Is Nothing Then Return requestId & "|ERROR|RECEIVER_NOT_RUNNING"

        Select Case parts(1).Trim().ToUpperInvariant()
            ' Repeated HELLOs keep the first restore point of the run, because
            ' CaptureControlOriginals returns early once one exists.
            Case "HELLO"
                CaptureControlOriginals()
                Return requestId & "|OK|CONTROL=1|BRIDGE=SDRPlay2RSS|VERSION=2.0.1"

            Case "GET"
                Return ControlSettingsResponse(requestId)

            Case "RESTORE"
                ' RESTORE before any HELLO in this run has nothing to return to.
                If Not controlOriginalCaptured Then Return requestId & "|ERROR|NO_RESTORE_POINT"
                ApplyControlSettings(controlOriginalAttenuation, controlOriginalOffset, controlOriginalGain)
                Return ControlSettingsResponse(requestId)

            Case "SAVE"
                ' The save is queued with BeginInvoke, so the reply goes out before the file is
                ' written. It writes the device's current offset, gain reduction and scale to
                ' filelast, or shows a save dialog if no file is set yet.
                Me.BeginInvoke(CType(Sub()
                                         offset = device.Offset
                                         gr = device.GainReduction
                                         RSSScaleBox.Text = device.RSSScale.ToString("0.########", Globalization.CultureInfo.InvariantCulture)
                                         filelast = saveconfig(filelast)
                                     End Sub, MethodInvoker))
                Return requestId & "|OK|SAVE_QUEUED"

            Case "SET"
                If parts.Length < 4 Then Return requestId & "|ERROR|EXPECTED_SET_PARAMETER_VALUE"
                Dim value As Double
                ' Values are always read in invariant form, so a client sends "0.5" whatever the
                ' form's culture.
                If Not Double.TryParse(parts(3), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then
                    Return requestId & "|ERROR|INVALID_NUMBER"
                End If

                Select Case parts(2).Trim().ToUpperInvariant()
                    Case "ATTEN", "ATTENUATION", "GR"
                        ' Gain reduction is clamped to 0–59 and rounded by CInt, so 70 becomes 59,
                        ' -3 becomes 0 and 12.5 becomes 12 (round to even).
                        device.GainReduction = CInt(Math.Max(0.0R, Math.Min(59.0R, value)))
                    Case "OFFSET"
                        ' Offsets outside ±100000 and scales outside (0, 1000] are rejected, and
                        ' the device is left unchanged.
                        If value < -100000.0R OrElse value > 100000.0R Then Return requestId & "|ERROR|OFFSET_OUT_OF_RANGE"
                        device.Offset = value
                    Case "GAIN", "SCALE"
                        If value <= 0 OrElse value > 1000 Then Return requestId & "|ERROR|GAIN_OUT_OF_RANGE"
                        device.RSSScale = value
                    Case Else
                        Return requestId & "|ERROR|UNKNOWN_PARAMETER"
                End Select

                ' The display refresh is queued, and the reply is built at once from the device's
                ' values.
                RefreshControlDisplays()
                Return ControlSettingsResponse(requestId)
        End Select

        ' Any command word not listed above ends here.
        Return requestId & "|ERROR|EXPECTED_SET_PARAMETER_VALUE"
    End Function

    ''' <summary>
    ''' Records gain reduction, offset and scale only on the first call since the last start, so the
    ''' restore point is the state before remote control began.
    ''' </summary>
    Private Sub CaptureControlOriginals()
        If controlOriginalCaptured Then Return
        controlOriginalAttenuation = device.GainReduction
        controlOriginalOffset = device.Offset
        controlOriginalGain = device.RSSScale
        controlOriginalCaptured = True
    End Sub

    ''' <summary>
    ''' Applies all three values at once and queues the display refresh; RESTORE uses it with the
    ''' captured values.
    ''' </summary>
    Private Sub ApplyControlSettings(attenuation As Integer, newOffset As Double, newGain As Double)
        device.GainReduction = attenuation
        device.Offset = newOffset
        device.RSSScale = newGain
        RefreshControlDisplays()
    End Sub

    ''' <summary>
    ''' Builds the OK reply with invariant numbers, and up to eight decimals for offset and scale,
    ''' for example "5|OK|ATTEN=40|OFFSET=0.1|GAIN=1|ATTEN_MIN=0|ATTEN_MAX=59".
    ''' </summary>
    Private Function ControlSettingsResponse(requestId As String) As String
        Return requestId & "|OK|ATTEN=" & device.GainReduction.ToString(Globalization.CultureInfo.InvariantCulture) &
               "|OFFSET=" & device.Offset.ToString("0.########", Globalization.CultureInfo.InvariantCulture) &
               "|GAIN=" & device.RSSScale.ToString("0.########", Globalization.CultureInfo.InvariantCulture) &
               "|ATTEN_MIN=0|ATTEN_MAX=59"
    End Function

    ''' <summary>
    ''' Queues an update of the gain, offset and scale displays and of the idle fields from the
    ''' device. It is skipped when the form has no window handle or is disposed, because BeginInvoke
    ''' needs one. The scale box is written in the current culture so the Enter handler and
    ''' saveconfig can parse it again.
    ''' </summary>
    Private Sub RefreshControlDisplays()
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        Me.BeginInvoke(CType(Sub()
                                 gr = device.GainReduction
                                 offset = device.Offset
                                 GainReductionBox.Text = "Gain reduction (" & gr.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
                                 OffsetLabel.Text = offset.ToString("0.###", Globalization.CultureInfo.CurrentCulture)
                                 RSSScaleBox.Text = device.RSSScale.ToString("0.########", Globalization.CultureInfo.CurrentCulture)
                                 StatusText.Text = "Receiver settings adjusted by RSSDN calibration control."
                             End Sub, MethodInvoker))
    End Sub


    ' configuration processing
    Public Function loadconfig(Optional filename As String = Nothing) As String
        ' Loads a config file into the form, but only while no acquisition is running; otherwise
        ' it sets a status message and returns filelast. With no file name it asks with an open
        ' dialog; a cancel leaves the name empty, and filelast is returned. Each tag is read in
        ' its own Try, so a missing or bad tag keeps the current value. The observatory path is
        ' the exception: if creating ObservatoryData fails, it throws ApplicationException after
        ' earlier tags are already applied. On success it returns the loaded file name.
        Dim centerfrequency As String, samplerate As String
        Dim x As String
        Dim rfbandwidth As Integer
        Dim framesize As Integer

        If device Is Nothing Then
            If String.IsNullOrEmpty(filename) Then
                Dim openFileDialog As New OpenFileDialog()
                openFileDialog.CheckFileExists = True
                openFileDialog.Filter = "Config files|*.config"
                openFileDialog.Title = "Load configuration"
                openFileDialog.RestoreDirectory = True
                openFileDialog.ShowDialog()

                filename = openFileDialog.FileName
            End If
            If Not String.IsNullOrEmpty(filename) AndAlso My.Computer.FileSystem.FileExists(filename) Then
                ' Read as UTF-8, the encoding saveconfig writes.
                x = My.Computer.FileSystem.ReadAllText(filename, System.Text.Encoding.UTF8)
                Try
                    centerfrequency = XMLTag(x, "centerfrequency", False)
                    CenterFrequencyBox.Text = centerfrequency
                Catch ex As Exception
                End Try

                Try
                    ' Setting the bandwidth index fires the handler that overwrites
                    ' RecordRangeBox, so the saved record range must be read afterwards to win.
                    rfbandwidth = XMLTag(x, "rfbandwidth", False)
                    RFBandwidthBox.SelectedIndex = rfbandwidth
                Catch ex As Exception
                End Try
                Try
                    samplerate = XMLTag(x, "samplerate", False)
                    SampleRateBox.Text = samplerate
                Catch ex As Exception
                End Try
                Try
                    framesize = XMLTag(x, "framesize", False)
                    FrameSizeBox1.SelectedIndex = framesize
                Catch ex As Exception
                End Try
                Try
                    RecordRangeBox.Text = XMLTag(x, "recordrange", False)
                Catch ex As Exception
                End Try
                Try
                    ' The saved flag is stored inverted, and the click handler below flips it back
                    ' while updating pfb and the window item. A missing tag pre-flips the current
                    ' state so the click restores it.
                    PolyphaseFilterBankToolStripMenuItem.Checked = Not CBool(XMLTag(x, "filterbank", False))
                Catch ex As Exception
                    PolyphaseFilterBankToolStripMenuItem.Checked = Not PolyphaseFilterBankToolStripMenuItem.Checked
                End Try
                ' Calling the click handler keeps pfb and the window-function item consistent with
                ' the loaded filter bank state.
                PolyphaseFilterBankToolStripMenuItem_Click(Nothing, Nothing)
                ' the above command turns false from true
                Try
                    RSSScaleBox.Text = XMLTag(x, "rssscale", False)
                Catch ex As Exception
                End Try
                Try
                    IntTimeBox.Text = XMLTag(x, "integrationtime", False)
                Catch ex As Exception
                End Try
                Try
                    gr = CInt(XMLTag(x, "gainreduction", False))
                Catch ex As Exception
                End Try
                Try
                    GainReductionBox.Text = sprintf("Gain reduction (%d)", gr)
                Catch ex As Exception
                End Try
                Try
                    ' The offset goes through ParseDecimal, so files written in either invariant
                    ' or regional form load.
                    offset = CDbl(ParseDecimal(XMLTag(x, "offset", False)))
                Catch ex As Exception
                End Try
                Try
                    OffsetLabel.Text = sprintf("%-3.1f", offset)
                Catch ex As Exception
                End Try
                Try
                    OffsetIncrementBox.Text = XMLTag(x, "offsetincrement", False)
                Catch ex As Exception
                End Try
                Try
                    StreamingDataPath = XMLTag(x, "streamingdatapath", False)
                Catch ex As Exception
                End Try
                Try
                    IntegrateDataPath = XMLTag(x, "integratedatapath", False)
                Catch ex As Exception
                End Try
                Try
                    FilterTapsPath = XMLTag(x, "filtertapspath", False)
                Catch ex As Exception
                End Try
                Try
                    SIDRetriesBox.SelectedIndex = XMLTag(x, "sidretries", False)
                Catch ex As Exception
                End Try

                Try
                    ServerPort = XMLTag(x, "serverport", False)
                Catch ex As Exception
                End Try
                ' A port of 0, from the tag or from a failed conversion earlier, becomes the
                ' default 8888.
                If ServerPort = 0 Then
                    ServerPort = 8888
                End If

                Dim observatorypath As String

                ' The only tag whose failure stops the load; the error is logged and rethrown as
                ' ApplicationException.
                Try
                    observatorypath = XMLTag(x, "observatorypath", False)
                    obs = New ObservatoryData(observatorypath, "ObservatoryLast.obs")
                Catch ex As Exception
                    SDRPlay.log(ex, "SDRPlay2RSS.log")
                    Throw New ApplicationException("SDRPlay2RSS.loadconfig - observatory path")
                End Try
                Try
                    StrDataSinkBox.SelectedIndex = XMLTag(x, "strdatasinkbox", False)
                Catch ex As Exception
                End Try
                Try
                    IntDataSinkBox.SelectedIndex = XMLTag(x, "intdatasinkbox", False)
                Catch ex As Exception
                End Try

                Try
                    LogScaleMenuItem.Checked = XMLTag(x, "logscale", False)
                Catch ex As Exception
                    LogScaleMenuItem.Checked = False
                End Try
                ' The streaming log-scale item mirrors the integrate item, the same pairing the
                ' menu handlers keep.
                StreamLogScaleMenuItem.Checked = LogScaleMenuItem.Checked

                Try
                    WindowFunctionMenuItem.Checked = XMLTag(x, "windowfunction", False)
                Catch ex As Exception
                    WindowFunctionMenuItem.Checked = False
                End Try
                StreamWindowingMenuItem.Checked = WindowFunctionMenuItem.Checked

                Try
                    GRLinkCheckBox.Checked = XMLTag(x, "GRLink", False)
                Catch ex As Exception
                    GRLinkCheckBox.Checked = False
                End Try

                Try
                    BiasTCheckBox.Checked = XMLTag(x, "biast", False)
                Catch ex As Exception
                    BiasTCheckBox.Checked = False
                End Try

                Dim rssOutputBits As Integer = 12
                Try
                    ' Any value other than 14, including a missing tag, gives 12-bit output in
                    ' SetRSSOutputBits.
                    rssOutputBits = XMLTag(x, "rssoutputbits", False)
                Catch ex As Exception
                    rssOutputBits = 12
                End Try
                SetRSSOutputBits(rssOutputBits)

                Dim antennaPortNumber As Integer = 0
                Dim tunerNumber As Integer = 1
                ' Missing tags keep port 0 and tuner 1; port numbers outside 0–3 fall back to A,
                ' and only tuner 2 selects Tuner B.
                Try : antennaPortNumber = XMLTag(x, "antennaport", False) : Catch : End Try
                Try : tunerNumber = XMLTag(x, "rspduotuner", False) : Catch : End Try
                selectedInput = CType(If(antennaPortNumber >= 0 AndAlso antennaPortNumber <= 3, antennaPortNumber, 0), SdrplayApi3Adapter.AntennaPort)
                selectedTuner = If(tunerNumber = 2, SdrplayApi3Adapter.sdrplay_api_TunerSelectT.sdrplay_api_Tuner_B, SdrplayApi3Adapter.sdrplay_api_TunerSelectT.sdrplay_api_Tuner_A)
                UpdateReceiverMenus()

                Try
                    ' The tag sets the background subtraction menu check and the field together.
                    bgs = XMLTag(x, "backgroundaverageenable", False)
                    BackgroundSubtractionToolStripMenuItem.Checked = bgs
                Catch ex As Exception
                End Try

                Try
                    ' Each of these numeric tags also updates its menu caption, but only when the
                    ' value parses.
                    triggerthreshold = CSng(ParseDecimal(XMLTag(x, "trigthreshold", False)))
                    TriggerThresholdMenuItem.Text = sprintf("Trigger threshold %3.1f", triggerthreshold)
                Catch ex As Exception
                End Try

                Try
                    backgroundaveragecount = CInt(ParseDecimal(XMLTag(x, "backgroundaveragecount", False)))
                    BackgroundCountMenuItem.Text = sprintf("Background average %d", backgroundaveragecount)
                Catch ex As Exception
                End Try

                Try
                    Streamingrecordtime = CDbl(ParseDecimal(XMLTag(x, "streamingrecordtime", False)))
                    StreamingRecordTimeToolStripMenuItem.Text = sprintf("Streaming record time %4.2f s", Streamingrecordtime)
                Catch ex As Exception
                End Try

                Try
                    Integraterecordtime = CDbl(ParseDecimal(XMLTag(x, "integraterecordtime", False)))
                    IntegrateRecordTimeToolStripMenuItem.Text = sprintf("Integrate record time %4.2f s", Integraterecordtime)
                Catch ex As Exception
                End Try

                ' Converts the freshly loaded invariant text into the current culture's format;
                ' any of the five core boxes left unparseable throws FormatException here.
                LocalizeNumericTextBoxes()
                StatusText.Text = "Configuration loaded."

                ' The window title shows the config name so the user can see which file Save will
                ' overwrite.
                Text = sprintf("%s - %s", "SDRPlay2RSS API 3  ", My.Computer.FileSystem.GetName(filename))
                Return filename
            Else
                ' Reached after a cancelled dialog or a missing file; the previous file stays
                ' current.
                Return filelast
            End If
        End If

        StatusText.Text = "Acquisition must be closed to load a configuration."
        Return filelast
    End Function


    ''' <summary>
    ''' Writes every setting as one tag per line to the given file, or to a file picked in a save
    ''' dialog when no name is given. A cancelled dialog leaves the name empty, so nothing is
    ''' written and filelast is returned. Numbers are written in invariant form so loadconfig can
    ''' read the file under any locale. Combo boxes are stored by index and menu states as Booleans.
    ''' It returns the name written.
    ''' </summary>
    Public Function saveconfig(Optional filename As String = Nothing) As String
        If String.IsNullOrEmpty(filename) Then

            Dim saveFileDialog As New SaveFileDialog()
            saveFileDialog.CheckFileExists = True
            saveFileDialog.Filter = "config files|*.config"
            saveFileDialog.Title = "Save configuration"
            saveFileDialog.CheckFileExists = False
            saveFileDialog.AddExtension = True
            saveFileDialog.ShowDialog()

            filename = saveFileDialog.FileName
        End If

        If Not String.IsNullOrEmpty(filename) Then
            Dim config As String = ""
            ' A single-span record range is normalised to invariant text; a two-frequency range is
            ' stored as typed.
            Dim storedRecordRange As String = RecordRangeBox.Text
            Dim parsedRecordRange As Decimal
            If TryParseRegionalDecimal(RecordRangeBox.Text, parsedRecordRange) Then
                storedRecordRange = parsedRecordRange.ToString("G29", Globalization.CultureInfo.InvariantCulture)
            End If

            ' persist values in invariant form so config files remain culture independent
            config = config & XMLEnclose(InvariantNumericText(CenterFrequencyBox.Text), "centerfrequency") & vbNewLine
            ' Combo boxes are saved by index, so changing the order of their items changes what
            ' old configs mean.
            config = config & XMLEnclose(CStr(RFBandwidthBox.SelectedIndex), "rfbandwidth") & vbNewLine
            config = config & XMLEnclose(InvariantNumericText(SampleRateBox.Text), "samplerate") & vbNewLine
            config = config & XMLEnclose(CStr(FrameSizeBox1.SelectedIndex), "framesize") & vbNewLine
            config = config & XMLEnclose(InvariantNumericText(IntTimeBox.Text), "integrationtime") & vbNewLine
            config = config & XMLEnclose(storedRecordRange, "recordrange") & vbNewLine
            ' Saved as the checked state; loadconfig inverts it on purpose before calling the
            ' click handler.
            config = config & XMLEnclose(CStr(PolyphaseFilterBankToolStripMenuItem.Checked), "filterbank") & vbNewLine
            ' Gain reduction is an integer, so its text has no decimal separator to localise.
            config = config & XMLEnclose(gr.ToString, "gainreduction") & vbNewLine
            config = config & XMLEnclose(InvariantNumericText(RSSScaleBox.Text), "rssscale") & vbNewLine
            config = config & XMLEnclose(triggerthreshold.ToString(Globalization.CultureInfo.InvariantCulture), "trigthreshold") & vbNewLine
            config = config & XMLEnclose(offset.ToString(Globalization.CultureInfo.InvariantCulture), "offset") & vbNewLine
            config = config & XMLEnclose(InvariantNumericText(OffsetIncrementBox.Text), "offsetincrement") & vbNewLine
            config = config & XMLEnclose(CStr(bgs), "backgroundaverageenable") & vbNewLine
            config = config & XMLEnclose(backgroundaveragecount.ToString(Globalization.CultureInfo.InvariantCulture), "backgroundaveragecount") & vbNewLine

            ' save observatory paths
            config = config & XMLEnclose(Streamingrecordtime.ToString(Globalization.CultureInfo.InvariantCulture), "streamingrecordtime") & vbNewLine
            config = config & XMLEnclose(Integraterecordtime.ToString(Globalization.CultureInfo.InvariantCulture), "integraterecordtime") & vbNewLine
            config = config & XMLEnclose(StreamingDataPath, "streamingdatapath") & vbNewLine
            config = config & XMLEnclose(IntegrateDataPath, "integratedatapath") & vbNewLine
            config = config & XMLEnclose(FilterTapsPath, "filtertapspath") & vbNewLine
            ' obs must exist here; Load creates it before the form can be closed or a save can be
            ' requested.
            config = config & XMLEnclose(obs.path, "observatorypath") & vbNewLine

            config = config & XMLEnclose(CStr(StrDataSinkBox.SelectedIndex), "strdatasinkbox") & vbNewLine
            config = config & XMLEnclose(CStr(IntDataSinkBox.SelectedIndex), "intdatasinkbox") & vbNewLine

            config = config & XMLEnclose(CStr(LogScaleMenuItem.Checked), "logscale") & vbNewLine
            config = config & XMLEnclose(CStr(WindowFunctionMenuItem.Checked), "windowfunction") & vbNewLine
            config = config & XMLEnclose(GRLinkCheckBox.Checked, "GRLink") & vbNewLine
            config = config & XMLEnclose(BiasTCheckBox.Checked, "biast") & vbNewLine
            config = config & XMLEnclose(If(RSS14BitMenuItem.Checked, "14", "12"), "rssoutputbits") & vbNewLine
            ' Enums are saved as their numeric values, which loadconfig range-checks and converts
            ' back.
            config = config & XMLEnclose(CStr(CInt(selectedInput)), "antennaport") & vbNewLine
            config = config & XMLEnclose(CStr(CInt(selectedTuner)), "rspduotuner") & vbNewLine
            config = config & XMLEnclose(CStr(SIDRetriesBox.SelectedIndex), "sidretries") & vbNewLine


            ' Uses the same UTF-8 encoding that loadconfig reads with.
            My.Computer.FileSystem.WriteAllText(filename, config, False, System.Text.Encoding.UTF8)
            StatusText.Text = "Configuation saved."
            Text = sprintf("%s - %s", "SDRPlay2RSS API 3  ", My.Computer.FileSystem.GetName(filename))
            Return filename
        Else
            Return filelast
        End If
    End Function

    Private Sub LoadConfToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoadConfToolStripMenuItem.Click
        filelast = loadconfig()
    End Sub

    Private Sub SaveConfToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveConfToolStripMenuItem.Click
        ' Save reuses the last file and only shows a dialog when there is none; Save As below
        ' always asks.
        filelast = saveconfig(filelast)
    End Sub

    Private Sub SaveAsMenuItem_Click(sender As Object, e As EventArgs) Handles SaveAsMenuItem.Click
        filelast = saveconfig()
    End Sub

    Private Sub SDRPlayTest_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Writes ReceiverLast.config on every close so ProcessStartupArguments can restore the
        ' session; the returned name is not stored.
        saveconfig(My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CurrentDirectory, "ReceiverLast.config"))
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        ' Waits, while pumping messages, until the acquisition clears device or a stop has been
        ' requested, so closing does not cut off a run in progress.
        While Not device Is Nothing AndAlso Not stopflag ' wait for closing of device
            Thread.Sleep(100)
            Application.DoEvents()
        End While
        Close()
    End Sub

    ''' <summary>
    ''' Raises gain reduction by one step, up to 80 here, while the remote SET limit is 59. With GR
    ''' link on and gain reduction below 59, it compensates the output: in log scale the offset goes
    ''' up by 1, and in linear scale the RSS scale is multiplied by 1.2589 and the offset divided by
    ''' it. For example, scale 1.000 becomes 1.259 and offset 0.1 becomes 0.0794. With no device
    ''' only the idle value rises, with no upper limit.
    ''' </summary>
    Private Sub GainUpButton_Click(sender As Object, e As EventArgs) Handles GainUpButton.Click
        If Not device Is Nothing Then
            If GRLinkCheckBox.Checked AndAlso device.GainReduction < 59 Then
                If LogScaleMenuItem.Checked Then
                    device.Offset += 1
                Else
                    device.RSSScale = CDbl(ParseDecimal(RSSScaleBox.Text)) * gainStepFactor
                    RSSScaleBox.Text = sprintf(device.RSSScale, "%5.3f")
                    device.Offset /= gainStepFactor
                End If
                OffsetLabel.Text = sprintf("%-5.3f", device.Offset)
            End If
            device.GainReduction = Math.Min(80, device.GainReduction + 1)
            gr = device.GainReduction
            GainReductionBox.Text = sprintf("Gain reduction (%d)", device.GainReduction)
        Else
            gr += 1
            GainReductionBox.Text = sprintf("Gain reduction (%d)", gr)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors GainUpButton_Click: gain reduction drops by one, never below 0. With link on and
    ''' above 0, log scale lowers the offset by 1 and linear scale divides the scale by 1.2589 while
    ''' multiplying the offset by it, so scale 1.259 returns to "1.00".
    ''' </summary>
    Private Sub GainDownButton_Click(sender As Object, e As EventArgs) Handles GainDownButton.Click
        If Not device Is Nothing Then
            If GRLinkCheckBox.Checked AndAlso device.GainReduction > 0 Then
                If LogScaleMenuItem.Checked Then
                    device.Offset -= 1
                Else
                    device.RSSScale = CDbl(ParseDecimal(RSSScaleBox.Text)) / gainStepFactor
                    RSSScaleBox.Text = Format(device.RSSScale, "0.00")
                    device.Offset *= gainStepFactor
                End If
                OffsetLabel.Text = sprintf("%-5.3f", device.Offset)
            End If
            device.GainReduction = Math.Max(0, device.GainReduction - 1)
            gr = device.GainReduction
            GainReductionBox.Text = sprintf("Gain reduction (%d)", device.GainReduction)
        Else
            gr = Math.Max(0, gr - 1)
            GainReductionBox.Text = sprintf("Gain reduction (%d)", gr)
        End If
    End Sub

    ''' <summary>
    ''' Adds the increment box value to the live device's offset when running, or to the idle offset
    ''' otherwise; only InvalidCastException is handled here.
    ''' </summary>
    Private Sub OffsetUpButton_Click(sender As Object, e As EventArgs) Handles OffsetUpButton.Click
        Try
            If Not device Is Nothing Then
                device.Offset += CDbl(ParseDecimal(OffsetIncrementBox.Text))
                OffsetLabel.Text = device.Offset.ToString
            Else
                offset += CDbl(ParseDecimal(OffsetIncrementBox.Text))
                OffsetLabel.Text = offset.ToString
            End If
        Catch ex As System.InvalidCastException
            StatusText.Text = Me.GetType.Name + ".OffsetUpButton_click - " + ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Subtracts the increment in the same way as the Up button, and shows the result with three
    ''' decimals.
    ''' </summary>
    Private Sub OffsetDownButton_Click(sender As Object, e As EventArgs) Handles OffsetDownButton.Click
        Try
            If Not device Is Nothing Then
                device.Offset -= CDbl(ParseDecimal(OffsetIncrementBox.Text))
                OffsetLabel.Text = sprintf("%-5.3f", device.Offset)
            Else
                offset -= CDbl(ParseDecimal(OffsetIncrementBox.Text))
                OffsetLabel.Text = sprintf("%-5.3f", offset)
            End If
        Catch ex As System.InvalidCastException
            StatusText.Text = Me.GetType.Name + ".OffsetDownButton_click - " + ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' On Enter during a run, applies the typed scale to the device. With GR link on, the offset is
    ''' multiplied by old scale / new scale to keep the product unchanged: going from 2 to 4 turns
    ''' offset 0.1 into 0.05. When idle, Enter changes nothing, and the box value is read at the
    ''' next start.
    ''' </summary>
    Private Sub RSSScaleBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles RSSScaleBox.KeyPress
        Dim x As Double
        If e.KeyChar = vbCr Then
            If Not device Is Nothing Then
                x = CDbl(ParseDecimal(RSSScaleBox.Text))
                If GRLinkCheckBox.Checked Then
                    device.Offset *= device.RSSScale / x ' adjust offset to compensate for scale factor change
                    OffsetLabel.Text = sprintf("%-5.3f", device.Offset)
                End If
                device.RSSScale = x
                RSSScaleBox.Text = sprintf(device.RSSScale, "%5.3f")
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty answer, including Cancel, leaves the threshold unchanged; the new value also
    ''' reaches a running device at once.
    ''' </summary>
    Private Sub TriggerThresholdMenuItem_Click(sender As Object, e As EventArgs) Handles TriggerThresholdMenuItem.Click
        Dim threshold As String = InputBox("Stream trigger threshold", "Stream", triggerthreshold.ToString)
        If threshold <> "" Then
            triggerthreshold = CSng(ParseDecimal(threshold))
            TriggerThresholdMenuItem.Text = sprintf("Trigger threshold %3.1f", triggerthreshold)
            If Not device Is Nothing Then
                device.TrigThreshold = triggerthreshold
            End If
        End If
    End Sub

    Private Sub BackgroundCountMenuItem_Click(sender As Object, e As EventArgs) Handles BackgroundCountMenuItem.Click
        Dim ans As String = InputBox("Background average count", "Integrate", backgroundaveragecount.ToString)
        If ans <> "" Then
            ' CInt on the decimal rounds half to even, so "2.5" gives 2.
            backgroundaveragecount = CInt(ParseDecimal(ans))
            BackgroundCountMenuItem.Text = sprintf("Background average %d", backgroundaveragecount)
            If Not device Is Nothing Then
                device.backgroundaveragecount = backgroundaveragecount
            End If
        End If
    End Sub

    ''' <summary>
    ''' The new record time is converted to frames for a running device, as at start.
    ''' </summary>
    Private Sub StreamingRecordTimeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StreamingRecordTimeToolStripMenuItem.Click
        Dim x As String = InputBox("StreamingRecordTime", "Streaming", Streamingrecordtime.ToString)
        If x <> "" Then
            Streamingrecordtime = CDbl(ParseDecimal(x))
            StreamingRecordTimeToolStripMenuItem.Text = sprintf("Streaming record time %d s", Streamingrecordtime)
            If Not device Is Nothing Then
                device.StreamingDuration = (Streamingrecordtime * device.SampleRate) / device.N ' in available frames
            End If
        End If
    End Sub


    ''' <summary>
    ''' The dialog result is not checked; the field takes whatever SelectedPath holds afterwards,
    ''' which starts as the current path.
    ''' </summary>
    Private Sub StreamingDataPathToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StreamingDataPathToolStripMenuItem.Click
        Dim foldDialog As New FolderBrowserDialog()

        foldDialog.SelectedPath = StreamingDataPath
        foldDialog.Description = "Path for streaming data"

        foldDialog.ShowDialog()

        StreamingDataPath = foldDialog.SelectedPath
    End Sub
    ''' <summary>
    ''' Sets IntegrateDataPath from a folder dialog seeded with the current path; this method has no
    ''' Handles clause.
    ''' </summary>
    Private Sub IntegrateDataPathToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim foldDialog As New FolderBrowserDialog()

        foldDialog.SelectedPath = IntegrateDataPath
        foldDialog.Description = "Path for integrated data"

        foldDialog.ShowDialog()

        IntegrateDataPath = foldDialog.SelectedPath
    End Sub

    ''' <summary>
    ''' Updates the caption and, during a run, the frame count, using the device's frame length.
    ''' </summary>
    Private Sub IntegrateRecordTimeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IntegrateRecordTimeToolStripMenuItem.Click
        Dim x As String = InputBox("IntegrateRecordTime", "Integrate", Integraterecordtime.ToString)
        If x <> "" Then
            Integraterecordtime = CDbl(ParseDecimal(x))
            IntegrateRecordTimeToolStripMenuItem.Text = sprintf("Integrate record time %d s", Integraterecordtime)
            If Not device Is Nothing Then
                device.StreamingDuration = (Integraterecordtime * device.SampleRate) / device.N ' in available frames
            End If
        End If
    End Sub

    ''' <summary>
    ''' The chosen folder is later passed to Integrating as the filter taps location.
    ''' </summary>
    Private Sub FilterTapsPathToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FilterTapsPathToolStripMenuItem.Click
        Dim foldDialog As New FolderBrowserDialog()

        foldDialog.SelectedPath = FilterTapsPath
        foldDialog.Description = "Path for filter taps"

        foldDialog.ShowDialog()

        FilterTapsPath = foldDialog.SelectedPath
    End Sub

    Private Sub BackgroundSubtractionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BackgroundSubtractionToolStripMenuItem.Click
        ' The menu check, the field and the BgRefresh button visibility are kept in step.
        BackgroundSubtractionToolStripMenuItem.Checked = Not BackgroundSubtractionToolStripMenuItem.Checked
        bgs = BackgroundSubtractionToolStripMenuItem.Checked
        BgRefresh.Visible = bgs
    End Sub

    ''' <summary>
    ''' Turning the filter bank on clears the window-function item, and a running device's window
    ''' flag follows; turning it off leaves windowing as it was, so the two are never on together.
    ''' </summary>
    Private Sub PolyphaseFilterBankToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PolyphaseFilterBankToolStripMenuItem.Click
        PolyphaseFilterBankToolStripMenuItem.Checked = Not PolyphaseFilterBankToolStripMenuItem.Checked
        pfb = PolyphaseFilterBankToolStripMenuItem.Checked
        WindowFunctionMenuItem.Checked = WindowFunctionMenuItem.Checked And Not pfb
        If Not device Is Nothing Then device.winflag = WindowFunctionMenuItem.Checked
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Dim myAppInfo As ApplicationServices.AssemblyInfo = My.Application.Info
        MsgBox(myAppInfo.ProductName + "   " + myAppInfo.Version.ToString + vbCrLf + myAppInfo.Description + vbCrLf + myAppInfo.CompanyName, MsgBoxStyle.OkOnly, Me.GetType.Name)
    End Sub

    ''' <summary>
    ''' Puts the selected passband width, in MHz, into the record range box as a span, so index 3
    ''' gives "1.536"; no selection leaves band at 0.
    ''' </summary>
    Private Sub RFBandwidthBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles RFBandwidthBox.SelectedIndexChanged
        Dim band As Double
        Select Case RFBandwidthBox.SelectedIndex
            Case 0
                band = 0.2
            Case 1
                band = 0.3
            Case 2
                band = 0.6
            Case 3
                band = 1.536
            Case 4
                band = 5.0
            Case 5
                band = 6.0
            Case 6
                band = 7.0
            Case 7
                band = 8.0
        End Select

        RecordRangeBox.Text = sprintf("%5.3f", band)
    End Sub

    Private Sub IntegrateDataPathMenuItem_Click_1(sender As Object, e As EventArgs) Handles IntegrateDataPathMenuItem.Click
        Dim foldDialog As New FolderBrowserDialog()

        foldDialog.SelectedPath = IntegrateDataPath
        foldDialog.Description = "Path for integrate data"

        foldDialog.ShowDialog()

        IntegrateDataPath = foldDialog.SelectedPath
    End Sub

    Private Sub ObservatoryInfoMenuItem_Click(sender As Object, e As EventArgs) Handles ObservatoryInfoMenuItem.Click
        ' Observatory settings cannot be opened while either acquisition flag is set.
        If Not streamingbusy AndAlso Not integratebusy Then obs.updateinfo() Else StatusText.Text = "ObservatoryInfo - acquisition in progress."

    End Sub

    Private Sub ObservatoryPathMenuItem_Click(sender As Object, e As EventArgs) Handles ObservatoryPathMenuItem.Click
        If Not streamingbusy AndAlso Not integratebusy Then obs.newpath(Nothing) Else StatusText.Text = "ObservatoryPath - acquisition in progress."
    End Sub

    ''' <summary>
    ''' Public entry for setting the observatory path: it creates obs when none exists, and
    ''' otherwise switches and reloads only for a non-empty path that differs from the current one.
    ''' </summary>
    Public Sub UpdateObservatoryData(path As String)
        If obs Is Nothing Then
            obs = New ObservatoryData(path, "ObservatoryLast.obs")
        ElseIf Not String.IsNullOrEmpty(path) AndAlso path <> obs.path Then
            obs.path = path
            obs.loadconfig(Nothing)
        End If
    End Sub

    Private Sub LogScaleMenuItem_Click(sender As Object, e As EventArgs) Handles LogScaleMenuItem.Click
        ' The integrate and streaming log-scale items are kept equal, and a running device is
        ' updated at once.
        LogScaleMenuItem.Checked = Not LogScaleMenuItem.Checked
        StreamLogScaleMenuItem.Checked = LogScaleMenuItem.Checked
        If Not device Is Nothing Then
            device.LogScale = LogScaleMenuItem.Checked
        End If
    End Sub

    Private Sub StreamLogScaleMenuItem_Click(sender As Object, e As EventArgs) Handles StreamLogScaleMenuItem.Click
        StreamLogScaleMenuItem.Checked = Not StreamLogScaleMenuItem.Checked
        LogScaleMenuItem.Checked = StreamLogScaleMenuItem.Checked
        If Not device Is Nothing Then
            device.LogScale = StreamLogScaleMenuItem.Checked
        End If
    End Sub

    ''' <summary>
    ''' Switching windowing on clears pfb and its menu check; switching it off leaves pfb unchanged.
    ''' </summary>
    Private Sub WindowFunctionMenuItem_Click(sender As Object, e As EventArgs) Handles WindowFunctionMenuItem.Click
        WindowFunctionMenuItem.Checked = Not WindowFunctionMenuItem.Checked
        StreamWindowingMenuItem.Checked = WindowFunctionMenuItem.Checked
        If Not device Is Nothing Then device.winflag = WindowFunctionMenuItem.Checked
        pfb = pfb AndAlso Not WindowFunctionMenuItem.Checked
        PolyphaseFilterBankToolStripMenuItem.Checked = pfb
    End Sub

    Private Sub StreamWindowingMenuItem_Click(sender As Object, e As EventArgs) Handles StreamWindowingMenuItem.Click
        StreamWindowingMenuItem.Checked = Not StreamWindowingMenuItem.Checked
        WindowFunctionMenuItem.Checked = StreamWindowingMenuItem.Checked
        If Not device Is Nothing Then device.winflag = StreamWindowingMenuItem.Checked
        pfb = pfb AndAlso Not StreamWindowingMenuItem.Checked
        PolyphaseFilterBankToolStripMenuItem.Checked = pfb
    End Sub

    'Test Status Text event
    Public Delegate Sub changecontroltextdelegate(text As String)
    ''' <summary>
    ''' Called from device threads as well as the UI. Off the UI thread it re-enters itself through
    ''' a synchronous Invoke, so the caller waits until the text is set.
    ''' </summary>
    Public Sub statustextcallback(s As String)
        If Me.InvokeRequired Then
            Me.Invoke(New changecontroltextdelegate(AddressOf statustextcallback), New Object() {s})
        Else
            StatusText.Text = s
        End If
    End Sub

    Private Sub SDRPlay2RSS_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Auto-start waits for Shown so the form is visible before the integration begins.
        If runimmediate Then
            IntegrateButton_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs background suspension in two phases, with the Static toggle carried between calls. The
    ''' first call clears bgs and arms a one-shot timer for the integration time, for example "5"
    ''' gives 5000 ms. The second call, from the timer, restores bgs from the menu and disarms the
    ''' timer.
    ''' </summary>
    Public Sub bgtimerhandler(x As Object)
        Static toggle As Boolean = False
        If toggle Then
            bgs = BackgroundSubtractionToolStripMenuItem.Checked
            ' Both arguments infinite stops the timer until the next first-phase call.
            bgtimer.Change(Timeout.Infinite, Timeout.Infinite)
            toggle = False
        Else
            bgs = False
            bgtimer.Change(CInt(1000 * CDbl(ParseDecimal(IntTimeBox.Text))), Timeout.Infinite)
            toggle = True
        End If
    End Sub

    Private Sub BgToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BgRefresh.Click
        ' Starts the first phase; a click during the wait runs the second phase at once and ends
        ' the suspension early.
        bgtimerhandler(Me)
    End Sub

    Private Sub OnlineHelpMenuItem_Click(sender As Object, e As EventArgs) Handles OnlineHelpMenuItem.Click
        ' Opens the online help page through the command shell's start command, minimized and
        ' without focus.
        Shell("cmd /c start http://help.example/SDRPlay2RSS/doc/SDRPlay2RSS.html", AppWinStyle.MinimizedNoFocus)
    End Sub

    ''' <summary>
    ''' F1 opens help and returns True so the key is not processed further; every other key goes to
    ''' the base class.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.F1
                OnlineHelpMenuItem_Click(Nothing, Nothing)
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        Return True
    End Function

    Private Sub SDRPlaylogMenuItem_Click(sender As Object, e As EventArgs) Handles SDRPlaylogMenuItem.Click
        ' The log names are relative, so start opens them from the current directory with the
        ' default program.
        Shell("cmd /c start SDRPlay.log", AppWinStyle.NormalFocus)
    End Sub

    Private Sub SDRPlay2RSSlogMenuItem_Click(sender As Object, e As EventArgs) Handles SDRPlay2RSSlogMenuItem.Click
        Shell("cmd /c start SDRPlay2RSS.log", AppWinStyle.NormalFocus)
    End Sub

    Private Sub BiasTCheckBox_Click(sender As Object, e As EventArgs) Handles BiasTCheckBox.Click
        ' The device's state is read back after setting, so the checkbox shows what the receiver
        ' accepted.
        If device IsNot Nothing Then
            device.BiasT = BiasTCheckBox.Checked
            BiasTCheckBox.Checked = device.BiasT
        End If
    End Sub

    ''' <summary>
    ''' Syncs the form with a newly built device: hardware version, antenna and, for hardware 3
    ''' only, tuner. It then applies or forces off bias-T by the device's support, disabling the
    ''' checkbox when there is none.
    ''' </summary>
    Private Sub ConfigureBiasTForActiveDevice()
        If device IsNot Nothing Then
            detectedHardware = device.hwver
            selectedInput = device.SelectedAntenna
            If detectedHardware = 3 Then selectedTuner = device.SelectedTuner
            UpdateReceiverMenus()
            If device.SupportsBiasT Then
                BiasTCheckBox.Enabled = True
                device.BiasT = BiasTCheckBox.Checked
                BiasTCheckBox.Checked = device.BiasT
            Else
                device.BiasT = False
                BiasTCheckBox.Checked = False
                BiasTCheckBox.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the antenna and tuner menus from selectedInput, selectedTuner and detectedHardware.
    ''' The array order A, B, C, Hi-Z must match the AntennaPort values 0–3, because the loop casts
    ''' the index to the port. While no hardware has been seen, every item stays enabled.
    ''' </summary>
    Private Sub UpdateReceiverMenus()
        Dim antennaItems = {AntennaAMenuItem, AntennaBMenuItem, AntennaCMenuItem, AntennaHiZMenuItem}
        ' During a run the device's tuner is used, so the antenna checks match the receiver
        ' actually open.
        Dim activeTuner = If(device Is Nothing, selectedTuner, device.SelectedTuner)
        For port As Integer = 0 To antennaItems.Length - 1
            Dim antennaPort = CType(port, SdrplayApi3Adapter.AntennaPort)
            antennaItems(port).Checked = (selectedInput = antennaPort)
            antennaItems(port).Enabled = (detectedHardware = 0 OrElse SdrplayApi3Adapter.SupportsAntenna(detectedHardware, activeTuner, antennaPort))
        Next
        ' For RSPduo Tuner 1, every antenna except B is accessed through 50-ohm SMA A and therefore is a selectable routing state.
        ' Tuner 2 remains the existing Tuner 1 antenna B selection.
        AntennaMenuItem.Enabled = (detectedHardware = 0 OrElse detectedHardware = 2 OrElse detectedHardware = 4 OrElse detectedHardware = 7 OrElse (detectedHardware = 3 AndAlso activeTuner = SdrplayApi3Adapter.sdrplay_api_TunerSelectT.sdrplay_api_Tuner_A))
        AntennaAMenuItem.ToolTipText = If(detectedHardware = 3, "Selected tuner's 50-ohm SMA input", "Antenna A")
        AntennaHiZMenuItem.ToolTipText = "RSP2/RSP2pro Hi-Z input, or RSPduo Tuner 1 Hi-Z input"
        ' Tuner choice is allowed only while idle, and only before any hardware is seen or for
        ' hardware 3.
        RspDuoTunerMenuItem.Enabled = (device Is Nothing AndAlso (detectedHardware = 0 OrElse detectedHardware = 3))
        RspDuoTunerMenuItem.ToolTipText = "Stop acquisition before selecting an RSPduo tuner."
        Tuner1MenuItem.Checked = (selectedTuner = SdrplayApi3Adapter.sdrplay_api_TunerSelectT.sdrplay_api_Tuner_A)
        ' Exactly one tuner item is checked at a time.
        Tuner2MenuItem.Checked = Not Tuner1MenuItem.Checked
    End Sub

    ''' <summary>
    ''' Maps the clicked item to its port and applies it to a running device first; if the device
    ''' refuses, selectedInput keeps its old value. Finally always re-syncs the menu checks.
    ''' </summary>
    Private Sub AntennaPort_Click(sender As Object, e As EventArgs) Handles AntennaAMenuItem.Click, AntennaBMenuItem.Click, AntennaCMenuItem.Click, AntennaHiZMenuItem.Click
        Dim port As SdrplayApi3Adapter.AntennaPort
        If sender Is AntennaBMenuItem Then
            port = SdrplayApi3Adapter.AntennaPort.B
        ElseIf sender Is AntennaCMenuItem Then
            port = SdrplayApi3Adapter.AntennaPort.C
        ElseIf sender Is AntennaHiZMenuItem Then
            port = SdrplayApi3Adapter.AntennaPort.HiZ
        Else
            port = SdrplayApi3Adapter.AntennaPort.A
        End If
        Try
            If device IsNot Nothing Then device.SelectedAntenna = port
            selectedInput = port
        Catch ex As Exception
            statustextcallback("Antenna selection failed: " & ex.Message)
        Finally
            UpdateReceiverMenus()
        End Try
    End Sub

    Private Sub RspDuoTuner_Click(sender As Object, e As EventArgs) Handles Tuner1MenuItem.Click, Tuner2MenuItem.Click
        ' Tuner changes are ignored during a run, matching the disabled menu.
        If device IsNot Nothing Then
            Return
        End If
        selectedTuner = If(sender Is Tuner2MenuItem, SdrplayApi3Adapter.sdrplay_api_TunerSelectT.sdrplay_api_Tuner_B, SdrplayApi3Adapter.sdrplay_api_TunerSelectT.sdrplay_api_Tuner_A)
        ' Tuner B has no Hi-Z choice here, so a Hi-Z selection falls back to antenna A.
        If selectedTuner = SdrplayApi3Adapter.sdrplay_api_TunerSelectT.sdrplay_api_Tuner_B AndAlso selectedInput = SdrplayApi3Adapter.AntennaPort.HiZ Then selectedInput = SdrplayApi3Adapter.AntennaPort.A
        UpdateReceiverMenus()
    End Sub

    ''' <summary>
    ''' Any value but 14 selects 12-bit; both menu checks and the caption are set together so only
    ''' one depth shows as checked.
    ''' </summary>
    Private Sub SetRSSOutputBits(bits As Integer)
        Dim fourteenBit = (bits = 14)
        RSS12BitMenuItem.Checked = Not fourteenBit
        RSS14BitMenuItem.Checked = fourteenBit
        RSSOutputBitsMenuItem.Text = If(fourteenBit, "RSS output: 14-bit", "RSS output: 12-bit")
    End Sub

    Private Sub RSS12BitMenuItem_Click(sender As Object, e As EventArgs) Handles RSS12BitMenuItem.Click
        SetRSSOutputBits(12)
    End Sub

    Private Sub RSS14BitMenuItem_Click(sender As Object, e As EventArgs) Handles RSS14BitMenuItem.Click
        SetRSSOutputBits(14)
    End Sub

    Private Sub GRLinkCheckBox_Click(sender As Object, e As EventArgs) Handles GRLinkCheckBox.Click
    End Sub

    Private Sub StatusStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles StatusStrip1.ItemClicked
    End Sub

    Private Sub GRLinkCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles GRLinkCheckBox.CheckedChanged
    End Sub

    Private Sub SIDRetriesBox_Click(sender As Object, e As EventArgs) Handles SIDRetriesBox.Click
    End Sub

    Private Sub RSSScaleBox_TextChanged(sender As Object, e As EventArgs) Handles RSSScaleBox.TextChanged
    End Sub

    Private Sub IntegrateButton_KeyPress(sender As Object, e As KeyPressEventArgs) Handles IntegrateButton.KeyPress
    End Sub


    Public Sub New()
        InitializeComponent()
    End Sub

End Class
