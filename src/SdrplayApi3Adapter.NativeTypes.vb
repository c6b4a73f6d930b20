' Declares managed mirrors of the SDRplay API v3 native enums and parameter structures that the
' adapter half of this class reads from and writes into native memory. The adapter copies a whole
' native block into one of these structures with Marshal.PtrToStructure, changes fields, and
' writes it back with Marshal.StructureToPtr. Field order and field types therefore decide which
' native bytes each member maps to. Enum members are passed to native calls as plain integers, so
' their values must match the native numbering.
Option Strict On
Option Explicit On
Imports System
Imports System.Runtime.InteropServices

Partial Public Class SdrplayApi3Adapter
#Region "Enums / basic types"

    ''' <summary>
    ''' Every native call returns one of these codes. Must compares each result against Success and
    ''' puts both the number and the member name into its exception text, so each name has to stay
    ''' paired with its value.
    ''' </summary>
    Public Enum sdrplay_api_ErrT
        sdrplay_api_Success = 0
        sdrplay_api_Fail = 1
        sdrplay_api_InvalidParam = 2
        sdrplay_api_OutOfRange = 3
        sdrplay_api_GainUpdateError = 4
        sdrplay_api_RfUpdateError = 5
        sdrplay_api_FsUpdateError = 6
        sdrplay_api_HwError = 7
        sdrplay_api_AliasingError = 8
        sdrplay_api_AlreadyInitialised = 9
        sdrplay_api_NotInitialised = 10
        sdrplay_api_NotEnabled = 11
        sdrplay_api_HwVerError = 12
        sdrplay_api_OutOfMemError = 13
        sdrplay_api_ServiceNotResponding = 14
        sdrplay_api_StartPending = 15
        sdrplay_api_StopPending = 16
        sdrplay_api_InvalidMode = 17
        sdrplay_api_FailedVerification1 = 18
        sdrplay_api_FailedVerification2 = 19
        sdrplay_api_FailedVerification3 = 20
        sdrplay_api_FailedVerification4 = 21
        sdrplay_api_FailedVerification5 = 22
        sdrplay_api_FailedVerification6 = 23
        sdrplay_api_InvalidServiceVersion = 24
    End Enum

    ''' <summary>
    ''' Start accepts only Tuner_A or Tuner_B. The chosen value is passed as the tuner argument of
    ''' Update, and SelectedRxChannelPtr reads rxChannelB only when it equals Tuner_B.
    ''' </summary>
    Public Enum sdrplay_api_TunerSelectT
        sdrplay_api_Tuner_Neither = 0
        sdrplay_api_Tuner_A = 1   ' Tuner channel Tuner1
        sdrplay_api_Tuner_B = 2   ' Tuner channel Tuner2
        sdrplay_api_Tuner_Both = 3
    End Enum
    ''' <summary>
    ''' The values are single bits so they can be tested as flags. Start checks a device's
    ''' rspDuoMode with And against Master before choosing an RSPduo, then writes Single_Tuner into
    ''' it before SelectDevice.
    ''' </summary>
    Public Enum sdrplay_api_RspDuoModeT
        sdrplay_api_RspDuoMode_Unknown = &H0
        sdrplay_api_RspDuoMode_Single_Tuner = &H1
        sdrplay_api_RspDuoMode_Dual_Tuner = &H2
        sdrplay_api_RspDuoMode_Master = &H4
        sdrplay_api_RspDuoMode_Slave = &H8
    End Enum

    ''' <summary>
    ''' Start copies the caller's value straight into tunerParams.bwType, so these numbers go to the
    ''' native side unchanged.
    ''' </summary>
    Public Enum sdrplay_api_Bw_MHzT
        sdrplay_api_BW_Undefined = 0
        sdrplay_api_BW_0_200 = 200
        sdrplay_api_BW_0_300 = 300
        sdrplay_api_BW_0_600 = 600
        sdrplay_api_BW_1_536 = 1536
        sdrplay_api_BW_5_000 = 5000
        sdrplay_api_BW_6_000 = 6000
        sdrplay_api_BW_7_000 = 7000
        sdrplay_api_BW_8_000 = 8000
    End Enum
    Public Enum sdrplay_api_If_kHzT
        ''' <summary>
        ''' Undefined is the only negative member; the other values pass through Start into
        ''' tunerParams.ifType as they are.
        ''' </summary>
        sdrplay_api_IF_Undefined = -1
        sdrplay_api_IF_Zero = 0
        sdrplay_api_IF_0_450 = 450
        sdrplay_api_IF_1_620 = 1620
        sdrplay_api_IF_2_048 = 2048
    End Enum

    Public Enum sdrplay_api_LoModeT
        sdrplay_api_LO_Undefined = 0
        sdrplay_api_LO_Auto = 1
        sdrplay_api_LO_120MHz = 2
        sdrplay_api_LO_144MHz = 3
        sdrplay_api_LO_168MHz = 4
    End Enum

    ''' <summary>
    ''' Start writes AGC_DISABLE into ctrlParams.agc.enable, so gain stays under the manual gRdB
    ''' control that SetGainReduction changes.
    ''' </summary>
    Public Enum sdrplay_api_AgcControlT
        sdrplay_api_AGC_DISABLE = 0
        sdrplay_api_AGC_100HZ = 1
        sdrplay_api_AGC_50HZ = 2
        sdrplay_api_AGC_5HZ = 3
        sdrplay_api_AGC_CTRL_EN = 4
    End Enum

    Public Enum sdrplay_api_AdsbModeT
        sdrplay_api_ADSB_DECIMATION = 0
        sdrplay_api_ADSB_NO_DECIMATION_LOWPASS = 1
        sdrplay_api_ADSB_NO_DECIMATION_BANDPASS_2MHZ = 2
        sdrplay_api_ADSB_NO_DECIMATION_BANDPASS_3MHZ = 3
    End Enum
    ''' <summary>
    ''' Start and SetGainReduction both write EXTENDED_MIN_GR into gain.minGr before applying a new
    ''' gRdB.
    ''' </summary>
    Public Enum sdrplay_api_MinGainReductionT
        sdrplay_api_EXTENDED_MIN_GR = 0
        sdrplay_api_NORMAL_MIN_GR = 20
    End Enum


#End Region

#Region "Helper Structs & Enums"

    ''' <summary>
    ''' Embedded by value in sdrplay_api_ControlParamsT, so its size and field order shift the
    ''' offset of every field that follows it there, including adsbMode.
    ''' </summary>
    Public Structure sdrplay_api_AgcT
        Public enable As sdrplay_api_AgcControlT
        Public setPoint_dBfs As Integer
        Public attack_ms As UShort
        Public decay_ms As UShort
        Public decay_delay_ms As UShort
        Public decay_threshold_dB As UShort
        Public syncUpdate As Integer
    End Structure


    ''' <summary>
    ''' Byte fields hold 0/1 switches and occupy one byte each in the marshalled layout.
    ''' </summary>
    Public Structure sdrplay_api_DecimationT
        Public enable As Byte
        Public decimationFactor As Byte
        Public wideBandSignal As Byte
    End Structure

    ''' <summary>
    ''' Start sets both switches to 1 so DC offset and IQ imbalance correction are on for every
    ''' stream it opens.
    ''' </summary>
    Public Structure sdrplay_api_DcOffsetT
        Public DCenable As Byte
        Public IQenable As Byte
    End Structure

    Public Structure sdrplay_api_RspDuoResetSlaveFlagsT
        Public resetGainUpdate As Byte
        Public resetRfUpdate As Byte
    End Structure

    ''' <summary>
    ''' Used only as the event id type in the native event callback delegate; the adapter's event
    ''' handler ignores every event.
    ''' </summary>
    Public Enum sdrplay_api_EventT
        sdrplay_api_GainChange = 0
        sdrplay_api_PowerOverloadChange = 1
        sdrplay_api_DeviceRemoved = 2
        sdrplay_api_RspDuoModeChange = 3
    End Enum

#End Region

#Region "Main Structure Definitions"

    ''' <summary>
    ''' Nested inside sdrplay_api_GainT; the fields stay in the order curr, max, min.
    ''' </summary>
    Public Structure sdrplay_api_GainValuesT
        Public curr As Single
        Public max As Single
        Public min As Single
    End Structure

    ''' <summary>
    ''' Start writes rfHz and sets syncUpdate to 0 before Init.
    ''' </summary>
    Public Structure sdrplay_api_RfFreqT
        Public rfHz As Double
        Public syncUpdate As Byte
    End Structure

    Public Structure sdrplay_api_DcOffsetTunerT
        Public dcCal As Byte
        Public speedUp As Byte
        Public trackTime As Integer
        Public refreshRateTime As Integer
    End Structure

#End Region

#Region "Channel Params"

    ''' <summary>
    ''' gRdB is clamped to 0..59 by Start and SetGainReduction before it is written here; Start also
    ''' sets LNAstate to 0.
    ''' </summary>
    Public Structure sdrplay_api_GainT
        Public gRdB As Integer
        Public LNAstate As Byte
        Public syncUpdate As Byte
        Public minGr As sdrplay_api_MinGainReductionT
        Public gainVals As sdrplay_api_GainValuesT
    End Structure


    ''' <summary>
    ''' SetAntenna writes tuner1AmPortSel only when Tuner A is selected (1 for Hi-Z, otherwise 0).
    ''' SetBiasT writes biasTEnable for hardware version 3.
    ''' </summary>
    Public Structure sdrplay_api_RspDuoTunerParamsT
        Public biasTEnable As Byte
        Public tuner1AmPortSel As Integer
        Public tuner1AmNotchEnable As Byte
        Public rfNotchEnable As Byte
        Public rfDabNotchEnable As Byte
        Public resetSlaveFlags As sdrplay_api_RspDuoResetSlaveFlagsT
    End Structure
    Public Structure sdrplay_api_Rsp1aTunerParamsT
        Public biasTEnable As Byte
    End Structure
    ''' <summary>
    ''' For hardware version 2, SetAntenna sets amPortSel to 1 only for Hi-Z, and antennaSel to 6
    ''' for port B or 5 otherwise.
    ''' </summary>
    Public Structure sdrplay_api_Rsp2TunerParamsT
        Public biasTEnable As Byte
        Public amPortSel As Integer
        Public antennaSel As Integer
        Public rfNotchEnable As Byte
    End Structure
    ' RSPdx HDR mode tuner config.
    Public Structure sdrplay_api_RspDxTunerParamsT
        Public hdrBw As Integer
    End Structure

    ''' <summary>
    ''' Nested first in sdrplay_api_RxChannelParamsT; Start fills bwType, ifType, gain and rfFreq
    ''' here.
    ''' </summary>
    Public Structure sdrplay_api_TunerParamsT
        Public bwType As sdrplay_api_Bw_MHzT
        Public ifType As sdrplay_api_If_kHzT
        Public loMode As sdrplay_api_LoModeT
        Public gain As sdrplay_api_GainT
        Public rfFreq As sdrplay_api_RfFreqT
        Public dcOffsetTuner As sdrplay_api_DcOffsetTunerT
    End Structure

    Public Structure sdrplay_api_ControlParamsT
        Public dcOffset As sdrplay_api_DcOffsetT
        Public decimation As sdrplay_api_DecimationT
        Public agc As sdrplay_api_AgcT
        ' ADS-B mode
        Public adsbMode As sdrplay_api_AdsbModeT
    End Structure


    ''' <summary>
    ''' SetAntenna, SetGainReduction, SetBiasT and Start copy this whole structure out of native
    ''' memory, change it and write it back. SetAntenna also sizes its rollback snapshot from this
    ''' type, so adding or reordering fields changes which bytes are read, written and restored.
    ''' </summary>
    Public Structure sdrplay_api_RxChannelParamsT
        Public tunerParams As sdrplay_api_TunerParamsT  ' Frequency, gain and filter parameters
        Public ctrlParams As sdrplay_api_ControlParamsT    ' AGC and other control parameters
        Public rsp1aTunerParams As sdrplay_api_Rsp1aTunerParamsT
        Public rsp2TunerParams As sdrplay_api_Rsp2TunerParamsT
        Public rspDuoTunerParams As sdrplay_api_RspDuoTunerParamsT
        Public rspDxTunerParams As sdrplay_api_RspDxTunerParamsT
    End Structure

#End Region

#Region "Stream Callback Stuff"

    ''' <summary>
    ''' StreamA_Callback reads this only when the params pointer is non-zero and keeps only the
    ''' three *Changed values. Packet numbering comes from the adapter's own counter, not from
    ''' firstSampleNum here.
    ''' </summary>
    Public Structure sdrplay_api_StreamCbParamsT
        Public firstSampleNum As UInteger    ' Absolute value of sample number of first sample in this callback
        Public grChanged As Integer    ' non-zero indicates a Gain or Power overload change
        Public rfChanged As Integer    ' non-zero indicates Frequency change
        Public fsChanged As Integer    ' non-zero indicates sample rate change
        Public numSamples As UInteger    ' number of samples in this callback
    End Structure

#End Region

    ''' <summary>
    ''' Wraps the native event parameter pointer without exposing any of its fields.
    ''' </summary>
    Public Structure sdrplay_api_EventParamsT_opaque
        Public p As IntPtr
    End Structure

End Class
