Imports System.Runtime.InteropServices
Imports Adapter = SDRPlay2RSS.SdrplayApi3Adapter

''' <summary>
''' The program's receiver classes on the stand-in API library: a tone at 27.25 MHz, tuned to 27
''' MHz at 2 MHz, lies 250 kHz up, in FFT bin 32 of 256.
''' </summary>
Public Class ReceiverTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with the tone set and no
    ''' model set. Dispose clears the model again after tests that set it.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_TONE_HZ", "27250000")
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_HWVER", Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_HWVER", Nothing)
    End Sub

    ''' <summary>
    ''' Opens at 27 MHz with 2 MHz sampling and 256-sample frames. The last argument picks the
    ''' antenna port, which is A unless another is given.
    ''' </summary>
    Shared Function OpenReceiver(Optional antenna As Adapter.AntennaPort = Adapter.AntennaPort.A) As SDRPlay
        Return New SDRPlay(27000000.0, SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_1_536, 2000000.0, 256,
                           SDRPlay.mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_A, False, Nothing, antenna)
    End Function

    ''' <summary>Power spectrum of one frame of 256 samples read through the adapter.</summary>
    Shared Function ReadSpectrum(device As SDRPlay) As Double()
        ' The private adapter is reached by reflection and switched on to hand out packets before
        ' one is read.
        Dim api = CType(GetPrivate(device, "_api3"), Adapter)
        api.SetConsumeEnabled(True)
        Dim i(255), q(255), iq(511) As Short, n As UInteger, gr, rf, fs As Integer
        Assert.Equal(Adapter.sdrplay_api_ErrT.sdrplay_api_Success, api.ReadPacket(i, q, n, gr, rf, fs))
        For s As Integer = 0 To 255
            iq(2 * s) = i(s) : iq(2 * s + 1) = q(s)
        Next
        Dim bytes(1023) As Byte, power(255) As Double
        ' The 512 shorts make 1024 bytes, copied raw.
        Buffer.BlockCopy(iq, 0, bytes, 0, 1024)
        Dim spec As New SpectralProcessing(256, 1, 1.0)
        spec.run(bytes, power)
        spec.close()
        Return power
    End Function

    Shared Function Params(device As SDRPlay) As SdrplayApi3Interop.sdrplay_api_DeviceParamsT
        ' Copies the device parameter block out of unmanaged memory through the adapter's private
        ' pointer. A later change therefore needs a new call to be seen.
        Return Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_DeviceParamsT)(CType(GetPrivate(GetPrivate(device, "_api3"), "_deviceParamsPtr"), IntPtr))
    End Function

    Shared Function Channel(device As SDRPlay) As Adapter.sdrplay_api_RxChannelParamsT
        Return Marshal.PtrToStructure(Of Adapter.sdrplay_api_RxChannelParamsT)(Params(device).rxChannelA)
    End Function

    <Fact>
    Sub TheToneShowsInItsBin()
        Dim device = OpenReceiver()
        Try
            ' With no model set, the receiver reports 255.
            Assert.Equal(255, CInt(device.hwver))
            Dim power = ReadSpectrum(device)
            ' 2 MHz over 256 bins is 7812.5 Hz per bin, and 250 kHz divided by that is 32.
            Assert.Equal(32, Array.IndexOf(power, power.Max()))
        Finally
            device.SafeShutdown("test")
        End Try
    End Sub

    <Fact>
    Sub GainReductionReachesTheReceiverAndItsLevel()
        Dim device = OpenReceiver()
        Try
            device.GainReduction = 70
            ' A request of 70 is out of range and comes back as 59, both from the property and in
            ' the channel parameters.
            Assert.Equal(59, device.GainReduction)
            Assert.Equal(59, Channel(device).tunerParams.gain.gRdB)
            ' A short pause lets the changed gain apply before the next packet is read.
            Threading.Thread.Sleep(50)
            Dim low = ReadSpectrum(device)(32)
            device.GainReduction = 19
            Threading.Thread.Sleep(50)
            Dim high = ReadSpectrum(device)(32)
            ' 40 dB less gain reduction: 10^4 times the power, less the noise.
            Assert.InRange(high / low, 1000.0, 100000.0)
        Finally
            device.SafeShutdown("test")
        End Try
    End Sub

    <Theory>
    <InlineData(2, Adapter.AntennaPort.HiZ, Adapter.AntennaPort.C)>
    <InlineData(4, Adapter.AntennaPort.C, Adapter.AntennaPort.HiZ)>
    <InlineData(255, Adapter.AntennaPort.A, Adapter.AntennaPort.B)>
    Sub AntennaPortsPerModel(model As Integer, port As Adapter.AntennaPort, missing As Adapter.AntennaPort)
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_HWVER", model.ToString())
        Dim device = OpenReceiver(port)
        Try
            Assert.Equal(port, device.SelectedAntenna)
            ' On model 2, HiZ shows as amPortSel 1. On model 4, port C shows as antennaSel 2 in
            ' the device parameters.
            Select Case model
                Case 2
                    Assert.Equal(1, Channel(device).rsp2TunerParams.amPortSel)
                Case 4
                    Dim dev = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_DevParamsT)(Params(device).devParams)
                    Assert.Equal(2, dev.rspDxParams.antennaSel)
            End Select
            ' Setting a missing port throws and leaves the chosen port in place.
            Assert.Throws(Of ArgumentException)(Sub() device.SelectedAntenna = missing)
            Assert.Equal(port, device.SelectedAntenna)
        Finally
            device.SafeShutdown("test")
        End Try
    End Sub

    <Fact>
    Sub BiasTReachesTheReceiver()
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_HWVER", "2")
        Dim device = OpenReceiver()
        Try
            Assert.True(device.SupportsBiasT)
            device.BiasT = True
            Assert.True(device.BiasT)
            ' biasTEnable in the RSP2 tuner parameters follows the property both ways.
            Assert.Equal(1, CInt(Channel(device).rsp2TunerParams.biasTEnable))
            device.BiasT = False
            Assert.False(device.BiasT)
            Assert.Equal(0, CInt(Channel(device).rsp2TunerParams.biasTEnable))
        Finally
            device.SafeShutdown("test")
        End Try
    End Sub

    <Fact>
    Sub SampleRateRangeFollowsTheModel()
        ' 1.5 MHz suits an RSP1A (255); an RSP2 refuses it and frees the receiver again.
        Dim open = Function() New SDRPlay(27000000.0, SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_0_600, 1500000.0, 256,
                                          SDRPlay.mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_A)
        open().SafeShutdown("test")
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_HWVER", "2")
        Assert.Throws(Of ArgumentException)(Sub() open())
        ' 2 MHz still opens on model 2.
        OpenReceiver().SafeShutdown("test")
    End Sub

    <Fact>
    Sub AdapterUsesItsOwnLibraryAndCloseStopsTheStream()
        ' The adapter takes its library path directly. The loop starts and closes twice to show
        ' that a closed stream can start again and keeps its path.
        Dim api As New Adapter("x64/sdrplay_api.dll")
        For i As Integer = 1 To 2
            api.Start(2000000.0, 27000000.0, Adapter.sdrplay_api_Bw_MHzT.sdrplay_api_BW_1_536, Adapter.sdrplay_api_If_kHzT.sdrplay_api_IF_Zero, 40)
            Assert.Equal("x64/sdrplay_api.dll", api.DllPath)
            api.CloseApi()
        Next
    End Sub

    <Fact>
    Sub ShutdownFreesTheReceiverForTheNext()
        ' Shutting one receiver down must let the next one open and deliver power.
        OpenReceiver().SafeShutdown("test")
        Dim device = OpenReceiver()
        Try
            Assert.True(ReadSpectrum(device).Max() > 0)
        Finally
            device.SafeShutdown("test")
        End Try
    End Sub
End Class
