Imports System.Runtime.InteropServices

Public Module SdrplayApi3Interop

    ''' <summary>
    ''' This returns the hardware version as a number from 0 to 255, taken from a device record
    ''' filled in by the driver. The record is passed by value, so the caller's copy is never
    ''' changed by this call. The result is never negative, even when the raw field reads as
    ''' negative, which lets callers compare it against small positive constants or use it in a
    ''' Select Case without a sign check.
    ''' </summary>
    Public Function HwVerByte(d As sdrplay_api_DeviceT) As Integer
        ' hwVer32 is read as a four-byte Int32 at offset 64, but only its lowest byte carries
        ' the version. On the little-endian platforms that .NET Framework runs on, that lowest
        ' byte is the byte at offset 64 itself. The mask throws away whatever the other three
        ' bytes happen to contain, so padding or stale bytes cannot change the result. For
        ' example, &H00000003 gives 3, &H12345603 also gives 3, and -1 (&HFFFFFFFF) gives 255.
        ' Without the mask, records that differ only in those upper bytes would report
        ' different versions and fail an equality test against the same model.
        Return d.hwVer32 And &HFF
    End Function

    ' =========== ENUMERATION DEFINITIONS ==========================================================================================================

    ' =========== STRUCTURE DEFINITIONS ============================================================================================================

    ' TYPE: sdrplay_api_ErrorInfoT
    ' DESC: Error Information logged within the API
    Public Structure sdrplay_api_ErrorInfoT
        ''' The name of the file where the error occured.
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)>
        Public [file] As String

        ''' The name of the function within the file  where the error occured.
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)>
        Public [function] As String

        ''' The line number in the file where the error occured.
        Public line As Integer

        ''' The message describing the error
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1024)>
        Public message As String
    End Structure

    ' TYPE: sdrplay_api_TransferModeT
    ' DESC: Tuner Transfer Mode - defines whether IQ data is required
    Public Enum sdrplay_api_TransferModeT As Integer
        ''' ADC IQ samples sent to Isoch Data Channel
        sdrplay_api_ISOCH = 0
        ''' ADC IQ samples sent to Bulk Data Channel (Not supported)
        sdrplay_api_BULK
    End Enum

    ' TYPE: sdrplay_api_ResetFlagsT
    ' DESC: Structure for selecting reset updates where more than one reset may be required
    Public Structure sdrplay_api_ResetFlagsT
        ' Reset the gain reduction in the Radio Frequency Gain Reduction (RFGR) block
        ''' (Default=1)
        ''' (0=No reset, 1=Reset) 
        Public resetGainUpdate As Byte

        ' Reset the frequency response in the Radio Frequency Filter (RFF) block
        ''' (Default=1)
        ''' (0=No reset, 1=Reset)
        Public resetRfUpdate As Byte

        ' Reset the frequency response in the Low If/Baseband Filter (BBF) block
        ''' (Default=1)
        ''' (0=No reset, 1=Reset) 
        Public resetFsUpdate As Byte
    End Structure

    ' TYPE: sdrplay_api_SyncUpdateT
    ' DESC: Structure selecting synch update period in samples and sample number
    Public Structure sdrplay_api_SyncUpdateT
        ''' (Default=0)
        ''' (0=not used, >=this number of samples) 
        Public sampleNum As UInteger

        ''' Sample interval between synch updates 
        ''' (Default=0)
        ''' (0=NotUsed) 
        Public period As UInteger
    End Structure

    ' TYPE: sdrplay_api_FsFreqT
    ' DESC: Structure for selecting Sample Rate and enabling / disabling an internal 2 stage decimator.
    Public Structure sdrplay_api_FsFreqT
        ' (Default=2 x 10^6)
        ' (200 x 10^3...12 x 10^ 6Hz)
        ''' Sample Rate in Hertz 
        Public fsHz As Double

        ' Update Sample Rate and baseband filter values immediately, or synchronized with another update
        ''' (Default=0)
        ''' (1=synchronized using syncUpdateSampleElapsed value,
        ''' 0=update immediately)
        Public syncUpdate As Byte

        ' Reinitialise the front end LO and divider to account for new sample rate
        ' Primarily used to reduce the spur level when the sample rate is changed.
        ''' (Default=0) 
        ''' (0=no re-initialisation, 1=re-initialise) 
        Public reCal As Byte
    End Structure

    ' TYPE: sdrplay_api_DevParamsT
    ' DESC: Settings for the tuner device
    Public Structure sdrplay_api_DevParamsT
        ' Master reference frequency correction in parts per million (PPM) applied to all oscillators that control the  sample rates and RF frequencies.
        '' (Default=0.0)
        ''' (-200.00 ... +200.0 PPM)
        ''' The PPM parameter is an estimate of the parts per million offset of the typical tuner reference from the true oscillator value due to component tolerances.  It would be set once when the API is started to calibrate out the individual system XTAL offset.
        ''' It can also be used to make a small correction to frequency errors.
        Public ppm As Double

        ' Sample rate configuration parameters.
        Public fsFreq As sdrplay_api_FsFreqT

        ' Synchronous update configuration parameters.
        Public syncUpdate As sdrplay_api_SyncUpdateT

        ' Reset flags.
        ' WARNING: DO NOT SET THIS STRUCTURE.  It is used for communication with the API Service.
        Public resetFlags As sdrplay_api_ResetFlagsT

        ' Data transfer mode.
        ' WARNING: DO NOT SET THIS ENUM.  Use the data transfer options in the CallbackFns when calling sdrplay_api_Init()
        Public mode As sdrplay_api_TransferModeT

        ' This is used to control the amount of data transferred per data callback.
        ' If set to less than the supported values, the requested amount only is returned.
        ' If set to a larger value, than the maximum is used.
        '' (Default=DAC_DEF_ISOCH_SAMPLES_PER_PACKET_HS=1024)
        '' (DAC_MIN_ISOCH_SAMPLES_PER_PACKET=192...DAC_MAX_ISOCH_SAMPLES_PER_PACKET=65472 for High-speed ISOCH mode)
        '' (DAC_MIN_BULK_SAMPLES_PER_PACKET=192...DAC_MAX_BULK_SAMPLES_PER_PACKET=262080 for Bulk mode)
        ' This value should be a multiple of:
        '' (DAC_SAMPLES_PER_PACKET_MULTIPLE_HS=192 for High-speed ISOCH mode) or 
        '' (DAC_SAMPLES_PER_PACKET_MULTIPLE_BULK=192 for Bulk mode)
        ' Mode, sample rate and ISOCH already available values are taken into account for the supplied value. For higher sample rates more samples will generally
        ' be available. As such the requested samplesPerPkt value will be rounded down to nearest value from SupportedValuesMap if there is one, if are more samples 
        ' are requested than any more values, the maximum value from the SupportedValuesMap is provided.
        Public samplesPerPkt As UInteger

        ' Radio Frequency Mode and Gain Channel A - Kindly look in Header/SdrplayApiRx.h file for API interface (radio Control functions) to assign your value to this variable 
        Public rsp1aParams As sdrplay_api_Rsp1aParamsT

        ' Radio Frequency Mode and Gain Channel B - Kindly look in Header/SdrplayApiRx.h file for API interface (radio Control functions) to assign your value to this variable 
        Public rsp2Params As sdrplay_api_Rsp2ParamsT

        ' Radio Frequency Mode and Gain Channel A and B - Kindly look in Header/SdrplayApiRx.h file for API interface (radio Control functions) to assign your value to this variable 
        Public rspDuoParams As sdrplay_api_RspDuoParamsT

        ' Radio Frequency Mode and Gain Channel A and B - Kindly look in Header/SdrplayApiRx.h file for API interface (radio Control functions) to assign your value to this variable 
        Public rspDxParams As sdrplay_api_RspDxParamsT
    End Structure

    ' TYPE: sdrplay_api_DeviceParamsT
    ' DESC: Structure to pass pointers to different Device and Tuner parameters
    Public Structure sdrplay_api_DeviceParamsT
        ' Pointer to sdrplay_api_DevParamsT structure
        Public devParams As IntPtr

        ' Pointer to Channel A sdrplay_api_RxChannelParamsT structure
        Public rxChannelA As IntPtr

        '' Pointer to Channel B sdrplay_api_RxChannelParamsT structure
        Public rxChannelB As IntPtr
    End Structure

    ' TYPE: sdrplay_api_RspDxParamsT
    ' DESC: Radio Frequency Mode and Gain Channel A and B
    Public Structure sdrplay_api_RspDxParamsT
        ' all the other params have to be added if desired to be edited as per Header/SdrplayApiRx.h file

        ' Hdr-Mode enable flag (FALSE = Disable/TRUE = Enable)
        Public hdrEnable As Byte

        ' BiasT control enable/disable - Only applicable for RSPdx
        ' This parameter is used to enable or disable the 5V bias power to an external LNA located near the antenna.
        '' (1=On/0=Off)
        Public biasTEnable As Byte

        ' RSPdx Antenna Selection - Only applicable for RSPdx
        ' - One of the three RF inputs is selected depending on the value of this parameter.
        Public antennaSel As Integer

        ' RF Notch Enable flag (RSPdx-R2 only) (FALSE = Disable/TRUE = Enable)
        Public rfNotchEnable As Byte

        ' Hdr-Mode RF DAB Notch Enable flag (RSPdx-R2 only) (FALSE = Disable/TRUE = Enable)
        Public rfDabNotchEnable As Byte
    End Structure

    ' TYPE: sdrplay_api_Rsp1aParamsT
    ' DESC: Radio Frequency Mode and Gain Channel A
    Public Structure sdrplay_api_Rsp1aParamsT
        ' all the other params have to be added if desired to be edited as per Header/SdrplayApiRx.h file

        ' Mode-A RF Notch Enable flag (TRUE=Enable, FALSE=Disable)
        Public rfNotchEnable As Byte

        ' Mode-A RF DAB Notch Enable flag (TRUE=Enable, FALSE=Disable)
        Public rfDabNotchEnable As Byte
    End Structure

    ' TYPE: sdrplay_api_Rsp2ParamsT
    ' DESC: Radio Frequency Mode and Gain Channel B
    Public Structure sdrplay_api_Rsp2ParamsT
        ' all the other params have to be added if desired to be edited as per Header/SdrplayApiRx.h file

        ' External Reference Enable/Disable - Only applicable for RSP2
        ' (TRUE = Enable, FALSE = Disable)
        Public extRefOutputEn As Byte
    End Structure

    ' TYPE: sdrplay_api_RspDuoParamsT
    ' DESC: Radio Frequency Mode and Gain Channel A and B
    Public Structure sdrplay_api_RspDuoParamsT
        ' extRefOutputEn is redundant - only for reference

        ' External Reference Output Enable/Disable - Only applicable for RSPduo
        ' (TRUE = Enable, FALSE = Disable)
        Public extRefOutputEn As Integer
    End Structure

    ' TYPE: sdrplay_api_DeviceT
    ''' <summary>
    ''' An array of devices is passed as input when calling ='sdrplay_api_GetDevices(...)' to provide a list of devices connected to the SDRplay API.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Public Structure sdrplay_api_DeviceT
        ''' <summary>
        ''' Serial Number of the device
        ''' </summary>
        ' 64 character array
        <FieldOffset(0)>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public SerNo As String
        ''' <summary>
        ''' Hardware version of the device used for initialisation. Update
        ''' after successful initialisation with the hardware version of the
        ''' active device.
        ''' NOTE: Check on sdrplay_api_RspDuoT is not required for API v3.xx
        ''' </summary>
        <FieldOffset(64)>
        Public hwVer32 As Int32

        ' AMENDMENT - Conversion from Enum to Integer is required as interop's object.Size does not support Custom Integer Types enum's optimization of using only as many bytes as is required for all parameters
        ''' <summary>
        ''' Tuner Select variable for Tuner selection in the device where applicable
        ''' Used only for RSPduo
        ''' </summary>
        <FieldOffset(68)>
        Public tuner As Integer  'sdrplay_api_TunerSelectT

        ''' <summary>
        ''' RSPduo mode variable containing the mode in RSPduo
        ''' Used only for RSPduo
        ''' </summary>
        <FieldOffset(72)>
        Public rspDuoMode As Integer  'sdrplay_api_RspDuoModeT

        ''' <summary>
        ''' Do NOT use this parameter for API version 3.xx. When used with different version of API v2.13 it represents enable or disable the master and slave devices.
        ''' </summary>
        <FieldOffset(76)>
        Public valid32 As Integer  'sdrplay_api_ValidT
        ''' <summary>
        ''' Used to tell the API which sample rate is 'active' when the Master/Slave/Single RSPduo cases are used
        ''' </summary>
        <FieldOffset(80)>
        Public rspDuoSampleFreq As Double

        ''' <summary>
        ''' Used to return a handle
        ''' </summary>
        <FieldOffset(88)>
        Public dev As IntPtr
    End Structure

    ' TYPE: sdrplay_api_CallbackFnsT
    ''' <summary>
    ''' Callback Functions Structure - The user is required to create their
    ''' callback functions and assign their function references to this
    ''' structure. Pass the structure into the Init() function call.
    ''' </summary>
    Public Structure sdrplay_api_CallbackFnsT
        ''' <summary>
        ''' StreamA callback
        ''' </summary>
        Public StreamACbFn As IntPtr  'sdrplay_api_StreamCallback_t

        ''' <summary>
        ''' StreamB callback
        ''' </summary>
        Public StreamBCbFn As IntPtr  'sdrplay_api_StreamCallback_t

        ''' <summary>
        ''' Event callback
        ''' </summary>
        Public EventCbFn As IntPtr  'sdrplay_api_EventCallback_t

    End Structure


    '' ========== FUNCTION POINTER DEFINITIONS ================================================================================================

    ''' <summary>
    ''' Optional function used to get an error string from a given error code.
    ''' </summary>
    ''' <param name="err"></param>
    ''' <returns>Pointer to a character string that represents the error code.</returns>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Function sdrplay_api_GetErrorString_t(err As Integer) As IntPtr

    ''' <summary>
    ''' Optional function used to get the last error recorded by the API without specify by type. The returned error
    ''' contains the filename, function name, line number in the file and detailed message relating to the error.
    ''' </summary>
    ''' <param name="device">Pointer to specific device to get the error from</param>
    ''' <returns>Pointer to the ErrorInfoT structure. Set to NULL if device specified does
    ''' not exist or is invalid.
    ''' </returns>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Function sdrplay_api_GetLastError_t(ByRef device As sdrplay_api_DeviceT) As IntPtr  'sdrplay_api_ErrorInfoT *

    ''' <summary>
    ''' Optional function used to get the last error recorded by the API sorted by type of error specified and the timestamp
    ''' when the error was recorded. The returned error contains the filename, function name, line number in the file
    ''' and detailed message relating to the error.
    ''' </summary>
    ''' <param name="device"> Pointer to specific device to get the error from</param>
    ''' <param name="errType">    Error type of the returned error, i.e the last error generated in a specific module
    '''     described by TuneMaster error types sdrplay_api_ErrorT in API header file.</param>
    ''' <param name="timeStamp">  Pointer to a timestamp variable that is filled with the creation timestamp of the
    '''     returned error in nanoseconds since epoch. Can be NULL if not required.</param>
    ''' <returns>Pointer to the ErrorInfoT structure. Returns NULL if an error with type
    ''' sdrplay_api_ErrorT of a specific device does not exist or is invalid.</returns>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Function sdrplay_api_GetLastErrorByType_t(ByRef device As sdrplay_api_DeviceT, errType As Integer, ByRef timeStamp As ULong) As IntPtr  'ByRef sdrplay_api_ErrorInfoT

    ''' ****************************************************************************************************
    ''' Stream callback function pointer prototype for Tuner A and B
    ''' <param Name = "xi">Pointer to Array of I samples</param>
    ''' <param Name = "xq">Pointer to Array of Q samples</param>
    ''' <param Name = "params">Pointer to stream parameters structure</param>
    ''' <param Name = "numSamples">Number of complex samples passed</param>
    ''' <param Name = "reset">Flg indicating re-initialisation has occured</param>
    ''' <param Name = "cbContext">callback context</param>
    ''' ****************************************************************************************************
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Sub sdrplay_api_StreamCallback_t(xi As IntPtr, xq As IntPtr, ByVal params As IntPtr, numSamples As UInteger, reset As UInteger, ByVal cbContext As IntPtr)

    ''' <summary>
    ''' Event callback function pointer prototype for API events
    ''' </summary>
    ''' <param name = "eventId">Specifies the event</param>
    ''' <param name = "tuner">Specifies the tuner to which event relates </param>
    ''' <param name = "params">Union of returned parameters selected according to EventId</param>
    ''' <param name = "cbContext">Callback Context</param>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Sub sdrplay_api_EventCallback_t(eventId As UInteger, tuner As UInteger, ByVal [params] As IntPtr, ByVal cbContext As IntPtr)
End Module
