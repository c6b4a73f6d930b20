' Declares the enumerations and structures that the SDRPlay class uses for receiver settings,
' error codes and device information. Bandwidth and IF each appear twice. mir_sdr_Bw_MHzT and
' mir_sdr_If_kHzT carry numeric values in kHz, while sdrplay_api_Bw_MHzT and sdrplay_api_If_kHzT
' are plain ordinals. The Map functions in SDRPlay translate between them by matching members, not
' by arithmetic.
Partial Public Class SDRPlay
    Enum mir_sdr_RSPII_BandT
        mir_sdr_RSPII_BAND_UNKNOWN = 0
        mir_sdr_RSPII_BAND_AM_LO
        mir_sdr_RSPII_BAND_AM_MID
        mir_sdr_RSPII_BAND_AM_HI
        mir_sdr_RSPII_BAND_VHF
        mir_sdr_RSPII_BAND_3
        mir_sdr_RSPII_BAND_X_LO
        mir_sdr_RSPII_BAND_X_MID
        mir_sdr_RSPII_BAND_X_HI
        mir_sdr_RSPII_BAND_4_5
        mir_sdr_RSPII_BAND_L
    End Enum
    Enum mir_sdr_RSPII_AntennaSelectT
        ''' <summary>
        ''' Values start at 5 rather than 0. The Antenna property of SDRPlay tests only for HiZ and
        ''' ANTENNA_B and treats every other value, including ANTENNA_A, as port A.
        ''' </summary>
        mir_sdr_RSPII_ANTENNA_A = 5
        mir_sdr_RSPII_ANTENNA_B = 6
        mir_sdr_RSPII_HiZ = 7
    End Enum
    Enum DCOffsetCorrectionMode
        ''' <summary>
        ''' Members after staticmode are numbered implicitly, so oneshot is 4 and continuous is 5.
        ''' </summary>
        staticmode = 0
        periodic6ms
        periodic12ms
        periodic24ms
        oneshot
        continuous
    End Enum
    Enum mir_sdr_MinGainReductionT
        mir_sdr_EXTENDED_MIN_GR = 0
        mir_sdr_NORMAL_MIN_GR = 20
    End Enum
    Enum mir_sdr_TransferModeT
        mir_sdr_ISOCH = 0
        mir_sdr_BULK
    End Enum
    Enum mir_sdr_JavaReqT
        mir_sdr_GetFd = 0
        mir_sdr_FreeFd
        mir_sdr_DevNotFound
        mir_sdr_DevRemoved
    End Enum
    Enum mir_sdr_LoModeT
        mir_sdr_LO_Undefined = 0
        mir_sdr_LO_Auto
        mir_sdr_LO_120MHz
        mir_sdr_LO_144MHz
        mir_sdr_LO_168MHz
    End Enum
    Enum GRUpdate
        immediate = 0
        synchronous
    End Enum
    Enum GRRelAbs
        relative = 0
        absolute
    End Enum
    Enum mir_sdr_BandT
        mir_sdr_BAND_AM_LO = 0
        mir_sdr_BAND_AM_MID
        mir_sdr_BAND_AM_HI
        mir_sdr_BAND_VHF
        mir_sdr_BAND_3
        mir_sdr_BAND_X
        mir_sdr_BAND_4_5
        mir_sdr_BAND_L
    End Enum
    Enum mir_sdr_ReasonForReinitT
        ''' <summary>
        ''' Each member is a distinct bit, so reasons can be combined with Or and tested with And;
        ''' for example CHANGE_GR Or CHANGE_RF_FREQ gives &amp;H5.
        ''' </summary>
        mir_sdr_CHANGE_NONE = &H0
        mir_sdr_CHANGE_GR = &H1
        mir_sdr_CHANGE_FS_FREQ = &H2
        mir_sdr_CHANGE_RF_FREQ = &H4
        mir_sdr_CHANGE_BW_TYPE = &H8
        mir_sdr_CHANGE_IF_TYPE = &H10
        mir_sdr_CHANGE_LO_MODE = &H20
    End Enum
    Enum mir_sdr_SetGrModeT
        mir_sdr_USE_SET_GR = 0
        mir_sdr_USE_SET_GR_ALT_MODE
        mir_sdr_USE_RSP_SET_GR
    End Enum
    Enum mir_sdr_Bw_MHzT
        ''' <summary>
        ''' Each value is the bandwidth in kHz despite the MHz in the name, so SDRPlay.bandwidth
        ''' turns BW_0_600 into 600,000 Hz by multiplying by 1000.
        ''' </summary>
        mir_sdr_BW_0_200 = 200
        mir_sdr_BW_0_300 = 300
        mir_sdr_BW_0_600 = 600
        mir_sdr_BW_1_536 = 1536
        mir_sdr_BW_5_000 = 5000
        mir_sdr_BW_6_000 = 6000
        mir_sdr_BW_7_000 = 7000
        mir_sdr_BW_8_000 = 8000
    End Enum
    Enum sdrplay_api_Bw_MHzT
        ''' <summary>
        ''' These numbers are only positions, so BW_5_000 is 4, not 5000; MapBw pairs them with
        ''' mir_sdr_Bw_MHzT member by member.
        ''' </summary>
        BW_0_200 = 0
        BW_0_300
        BW_0_600
        BW_1_536
        BW_5_000
        BW_6_000
        BW_7_000
        BW_8_000
    End Enum
    Enum mir_sdr_If_kHzT
        ''' <summary>
        ''' Values are the IF in kHz; sdrplay_api_If_kHzT numbers the same four choices 0 to 3.
        ''' </summary>
        mir_sdr_IF_Zero = 0
        mir_sdr_IF_0_450 = 450
        mir_sdr_IF_1_620 = 1620
        mir_sdr_IF_2_048 = 2048
    End Enum
    Enum sdrplay_api_If_kHzT 'for alignment with the "API"
        ZeroIF = 0
        IF_0_450
        IF_1_620
        IF_2_048
    End Enum
    Enum mir_sdr_AgcControlT
        mir_sdr_AGC_DISABLE = 0
        mir_sdr_AGC_100HZ
        mir_sdr_AGC_50HZ
        mir_sdr_AGC_5HZ
    End Enum
    Enum mir_sdr_ErrT
        mir_sdr_Success = 0
        mir_sdr_Fail = 1
        mir_sdr_InvalidParam = 2
        mir_sdr_OutOfRange = 3
        mir_sdr_GainUpdateError = 4
        mir_sdr_RfUpdateError = 5
        mir_sdr_FsUpdateError = 6
        mir_sdr_HwError = 7
        mir_sdr_AliasingError = 8
        mir_sdr_AlreadyInitialised = 9
        mir_sdr_NotInitialised = 10
        mir_sdr_NotEnabled = 11
        mir_sdr_HwVerError = 12
        mir_sdr_OutOfMemError = 13
    End Enum
    Enum mir_sdr_GainMessageIdT
        ''' <summary>
        ''' In Visual Basic &amp;H80000000 is the Integer -2147483648, so the two implicitly
        ''' numbered members that follow are one and two above it.
        ''' </summary>
        mir_sdr_GAIN_MESSAGE_START_ID = &H80000000
        mir_sdr_ADC_OVERLOAD_DETECTED
        mir_sdr_ADC_OVERLOAD_CORRECTED
    End Enum
    Public Enum GainMapSettings
        defaultset = 0
        newset
    End Enum
    Public Enum EnableDisable
        disable = 0
        enable
        ''' <summary>
        ''' reset takes the value 2, after the disable/enable pair.
        ''' </summary>
        reset
    End Enum
    Public Structure mir_sdr_DeviceT
        Public SerNo() As Char
        Public DevNm() As Char
        Public hwVer As Byte
        Public devAvail As Byte
    End Structure
    Public Structure mir_sdr_GainValuesT
        Public curr As Single
        Public max As Single
        Public min As Single
    End Structure
End Class
