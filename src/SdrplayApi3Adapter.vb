' Loads the SDRplay API v3 DLL at run time, binds its exports as Cdecl delegates and drives one
' receiver through them. OpenApi loads the library and opens a session. Start locks the device
' API, picks the first usable device, selects it, writes sample rate, frequency, gain and antenna
' into the native parameter block, then calls Init with stream callbacks. The stream callback runs
' on a native thread and copies each block of I/Q samples into pooled arrays wrapped as IQPacket,
' then puts it in a bounded queue. ReadPacket drains that queue into caller buffers of any length,
' keeping a partly read packet across calls. Gain, Bias-T and antenna changes rewrite the native
' structures and call Update while streaming, and Stop, StopAndCleanup and CloseApi tear down in
' the order Uninit, ReleaseDevice, Close.
Option Strict On
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices.ComTypes
Imports System.ComponentModel
Imports Microsoft.Win32


Partial Public Class SdrplayApi3Adapter
    ''' <summary>
    ''' Values are cast straight to the native antennaSel for RSPdx models, so they must not be
    ''' renumbered.
    ''' </summary>
    Public Enum AntennaPort
        A = 0
        B = 1
        C = 2
        ''' <summary>
        ''' HiZ is 3, outside the A..C range that SupportsAntenna allows for hardware 4 and 7, so
        ''' the RSPdx path never writes 3 as antennaSel.
        ''' </summary>
        HiZ = 3
    End Enum

    ''' <summary>
    ''' SetLastError is on so OpenApi can put Marshal.GetLastWin32Error into its Win32Exception when
    ''' loading fails.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="LoadLibraryW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function LoadLibraryW(lpFileName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="FreeLibrary", SetLastError:=True)>
    Private Shared Function FreeLibrary(hModule As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Export names are narrow strings, hence CharSet.Ansi; GetFn and BindProc both resolve exports
    ''' from _hMod through this.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetProcAddress", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function GetProcAddress(hModule As IntPtr, procName As String) As IntPtr
    End Function

#Region "Native function delegates"

    ''' <summary>
    ''' These delegates must match the native Cdecl signatures exactly. A wrong parameter type or
    ''' ByRef corrupts the native stack or hands the wrong data to the DLL.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Private Delegate Function sdrplay_api_ApiVersion_t(ByRef apiVer As Single) As sdrplay_api_ErrT
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_Open_t() As sdrplay_api_ErrT
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_Close_t() As sdrplay_api_ErrT
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_LockDeviceApi_t() As sdrplay_api_ErrT
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_UnlockDeviceApi_t() As sdrplay_api_ErrT
    ''' <summary>
    ''' The native side fills the caller's buffer with up to maxDevs entries and writes the number
    ''' found into numDevs.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_GetDevices_t(devices As IntPtr, ByRef numDevs As UInt32, maxDevs As UInt32) As sdrplay_api_ErrT
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_SelectDevice_t(ByRef device As SdrplayApi3Interop.sdrplay_api_DeviceT) As sdrplay_api_ErrT
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_ReleaseDevice_t(ByRef device As SdrplayApi3Interop.sdrplay_api_DeviceT) As sdrplay_api_ErrT
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_GetDeviceParams_t(dev As IntPtr, ByRef deviceParams As IntPtr) As sdrplay_api_ErrT
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_Init_t(dev As IntPtr, ByRef cbFns As SdrplayApi3Interop.sdrplay_api_CallbackFnsT, cbContext As IntPtr) As sdrplay_api_ErrT
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_Uninit_t(dev As IntPtr) As sdrplay_api_ErrT
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_Update_t(dev As IntPtr, tuner As sdrplay_api_TunerSelectT, reasonForUpdate As Integer, reasonForUpdateExtension1 As Integer) As sdrplay_api_ErrT
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_DisableHeartbeat_t() As sdrplay_api_ErrT
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Sub sdrplay_api_StreamCallback_t(xi As IntPtr, xq As IntPtr, params As IntPtr, numSamples As UInteger, reset As UInteger, cbContext As IntPtr)
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Sub sdrplay_api_EventCallback_t(eventId As sdrplay_api_EventT, tuner As sdrplay_api_TunerSelectT, params As IntPtr, cbContext As IntPtr)

#End Region

#Region "State"

    ''' <summary>
    ''' Holds the function pointers given to Init; it is built from the _cbA and _cbEvt delegates.
    ''' </summary>
    Private _cbFns As SdrplayApi3Interop.sdrplay_api_CallbackFnsT

    ' error reporting
    Private _GetLastError As SdrplayApi3Interop.sdrplay_api_GetLastError_t
    Private _GetLastErrorByType As SdrplayApi3Interop.sdrplay_api_GetLastErrorByType_t

    ' diag
    Private _packetCount As Long = 0

    ''' <summary>
    ''' Running 64-bit sample counter kept only by the stream callback. It restarts at 0 when the
    ''' native reset flag is set, and ReadPacket reports it truncated to 32 bits.
    ''' </summary>
    Private _nextSampleNum As ULong = 0UL

    Private _dllPath As String = ""

    ''' <summary>
    ''' Zero means no library is loaded. GetFn and BindProc resolve exports from this handle, so
    ''' OpenApi must set it before binding anything.
    ''' </summary>
    Private _hMod As IntPtr = IntPtr.Zero

    Private _Open As sdrplay_api_Open_t
    Private _Close As sdrplay_api_Close_t
    Private _ApiVersionFn As sdrplay_api_ApiVersion_t
    Private _LockDeviceApi As sdrplay_api_LockDeviceApi_t
    Private _UnlockDeviceApi As sdrplay_api_UnlockDeviceApi_t
    Private _GetDevices As sdrplay_api_GetDevices_t
    Private _SelectDevice As sdrplay_api_SelectDevice_t
    Private _ReleaseDevice As sdrplay_api_ReleaseDevice_t
    Private _GetDeviceParams As sdrplay_api_GetDeviceParams_t
    Private _Init As sdrplay_api_Init_t
    Private _Uninit As sdrplay_api_Uninit_t
    Private _Update As sdrplay_api_Update_t
    Private _DisableHeartbeat As sdrplay_api_DisableHeartbeat_t

    ''' <summary>
    ''' These flags make repeated calls harmless: OpenApi returns at once when _opened is set, and
    ''' Start exits when _streaming is set. Setters call Update only when _streaming is True.
    ''' </summary>
    Private _opened As Boolean = False
    Private _streaming As Boolean = False

    ''' <summary>
    ''' Copy of the selected native device entry. SelectDevice takes it ByRef and fills dev, and
    ''' teardown clears dev. A non-empty SerNo is what Stop and StopAndCleanup treat as "a device
    ''' was selected".
    ''' </summary>
    Private _device As SdrplayApi3Interop.sdrplay_api_DeviceT

    ''' <summary>
    ''' Points at native memory owned by the DLL. Every setter copies the top-level structure out of
    ''' it on each call instead of caching it, and teardown resets it to zero.
    ''' </summary>
    Private _deviceParamsPtr As IntPtr = IntPtr.Zero
    Private _chosenTuner As sdrplay_api_TunerSelectT = sdrplay_api_TunerSelectT.sdrplay_api_Tuner_A

    ''' <summary>
    ''' Set after Init from devParams.samplesPerPkt, with 4096 used when that value is zero or
    ''' negative; it sizes the preallocated pool arrays.
    ''' </summary>
    Private _samplesPerPkt As Integer = 0

    ''' <summary>
    ''' The delegates are kept in fields because native code holds function pointers made from them.
    ''' If they were collected, the next native callback would call into freed code.
    ''' </summary>
    Private _cbA As SdrplayApi3Interop.sdrplay_api_StreamCallback_t
    Private _cbEvt As SdrplayApi3Interop.sdrplay_api_EventCallback_t

    Private ReadOnly _qI As New ConcurrentQueue(Of Short())()
    Private ReadOnly _qQ As New ConcurrentQueue(Of Short())()
    Private ReadOnly _dataReady As New AutoResetEvent(False)

    Private _lastFirstSampleNum As UInteger = 0UI
    Private _lastGrChanged As Integer = 0
    Private _lastRfChanged As Integer = 0
    Private _lastFsChanged As Integer = 0

    ''' <summary>
    ''' Integer rather than Boolean so Interlocked.Exchange and Volatile.Read can share it between
    ''' the consumer thread and the native callback thread; 0 makes the callback drop every block.
    ''' </summary>
    Private _consumeEnabled As Integer = 0

    Public Class IQPacket
        Public I As Short()
        Public Q As Short()
        Public Count As Integer
        Public FirstSampleNum As ULong
        Public GrChanged As Integer
        Public RfChanged As Integer
        Public FsChanged As Integer
    End Class

    ''' <summary>
    ''' Capacity of _packets. When it is full, the callback discards the oldest packet to make room
    ''' instead of blocking the native thread.
    ''' </summary>
    Private _maxPackets As Integer = 4096
    ''' <summary>
    ''' Created in Start only after Init; until then it is Nothing, which ClearPacketQueue checks
    ''' for.
    ''' </summary>
    Private _packets As BlockingCollection(Of IQPacket)
    ''' <summary>
    ''' Packet that ReadPacket has started but not finished, carried between calls; _pendingOffset
    ''' is the index of its next unread sample.
    ''' </summary>
    Private _pendingPacket As IQPacket = Nothing
    Private _pendingOffset As Integer = 0
    ''' <summary>
    ''' Spare sample arrays shared by the callback (takes) and the consumer (returns); an array of
    ''' the wrong length taken by the callback is dropped and replaced.
    ''' </summary>
    Private ReadOnly _poolI As New ConcurrentBag(Of Short())
    Private ReadOnly _poolQ As New ConcurrentBag(Of Short())
    ''' <summary>
    ''' The order differs on purpose. Enabling empties the queue before opening the gate, so samples
    ''' from before the call are never read. Disabling closes the gate first, so callbacks that
    ''' arrive afterwards add nothing to the emptied queue.
    ''' </summary>
    Public Sub SetConsumeEnabled(enabled As Boolean)
        If enabled Then
            ClearPacketQueue()
            Interlocked.Exchange(_consumeEnabled, 1)
        Else
            Interlocked.Exchange(_consumeEnabled, 0)
            ClearPacketQueue()
        End If
    End Sub

#End Region

#Region "Public API"

    Public ReadOnly Property SamplesPerPacket As Integer
        Get
            Return _samplesPerPkt
        End Get
    End Property
    Public ReadOnly Property SelectedSerial As String
        Get
            ' SerNo is Nothing until a device has been chosen, so the property returns an empty
            ' string in that case.
            Return If(_device.SerNo, "")
        End Get
    End Property


    Public ReadOnly Property HwVersion As Integer
        Get
            ' Only the low byte of hwVer32 is used; every model-specific branch in this class
            ' switches on this value.
            Return (_device.hwVer32 And &HFF)
        End Get
    End Property


    Public ReadOnly Property SupportsBiasT As Boolean
        Get
            ' For version 3 the answer depends on the tuner chosen in Start; for example Tuner_B
            ' gives True and Tuner_A gives False.
            Select Case HwVersion
                Case 2, 4, 6, 7
                    Return True
                Case 3
                    ' RSPduo: Bias-T only on Tuner 2.
                    Return (_chosenTuner = sdrplay_api_TunerSelectT.sdrplay_api_Tuner_B)
                Case 5
                    Return False
                Case 255
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property


    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _opened
        End Get
    End Property

    Public ReadOnly Property IsStreaming As Boolean
        Get
            Return _streaming
        End Get
    End Property

    ''' <summary>
    ''' SetAntenna updates this only after the native write and any Update have succeeded, so a
    ''' failed change leaves the old value.
    ''' </summary>
    Public Property ActiveAntenna As AntennaPort = AntennaPort.A
    Public ReadOnly Property SelectedTuner As sdrplay_api_TunerSelectT
        Get
            Return _chosenTuner
        End Get
    End Property

    ''' <summary>
    ''' Rules per hardware version, for example hw 3 with Tuner_B and HiZ gives False, hw 4 with HiZ
    ''' gives False because HiZ (3) is above C (2), and an unlisted version accepts only A.
    ''' </summary>
    Public Shared Function SupportsAntenna(hw As Integer,
                                    tuner As sdrplay_api_TunerSelectT,
                                    port As AntennaPort) As Boolean
        Select Case hw
            Case 2  ' RSP2: A, B or Hi-Z
                Return port = AntennaPort.A OrElse port = AntennaPort.B OrElse port = AntennaPort.HiZ
            Case 4, 7  ' RSPdx / RSPdxR2: A, B or C
                Return port >= AntennaPort.A AndAlso port <= AntennaPort.C
            Case 3  ' RSPduo: Tuner 1 has A/Hi-Z; Tuner 2 has A only
                Return port = AntennaPort.A OrElse
                (tuner = sdrplay_api_TunerSelectT.sdrplay_api_Tuner_A AndAlso port = AntennaPort.HiZ)
            Case Else   ' single antenna input
                Return port = AntennaPort.A
        End Select
    End Function

    ''' <summary>
    ''' Validates the port, writes it into the native parameter block, and pushes it with Update
    ''' only while streaming. Before streaming the value waits in the block for Init to apply it.
    ''' _deviceParamsPtr must already be valid, which Start provides.
    ''' </summary>
    Public Sub SetAntenna(port As AntennaPort)
        If Not SupportsAntenna(HwVersion, _chosenTuner, port) Then
            Throw New ArgumentException("The selected antenna input is unavailable on this receiver/tuner.")
        End If

        ' This is a managed copy; its devParams and rxChannel fields still point into native
        ' memory, which is where the changes below are written.
        Dim dp = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_DeviceParamsT)(_deviceParamsPtr)
        Dim reasonChanged As Integer = 0, reasonDev As Integer = 0
        Dim pChanged As IntPtr = IntPtr.Zero
        Dim before As Byte() = Nothing

        Select Case HwVersion
            Case 4, 7
                ' RSPdx / RSPdx-R2 — devParams->rspDxParams, NOT the tuner block.
                ' Update(mode) is required to apply — writing the struct then calling Update.
                pChanged = dp.devParams
                ' Snapshot of the native bytes about to be changed, sized from the managed
                ' structure, so a failed Update can put them back.
                before = New Byte(Marshal.SizeOf(GetType(SdrplayApi3Interop.sdrplay_api_DevParamsT)) - 1) {}
                Marshal.Copy(pChanged, before, 0, before.Length)
                Dim dev = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_DevParamsT)(dp.devParams)
                ' Relies on AntennaPort values equalling the native antennaSel numbers for these
                ' models.
                dev.rspDxParams.antennaSel = CInt(port)
                Marshal.StructureToPtr(dev, dp.devParams, False)
                reasonDev = 4   ' RspDx antenna control
            Case 2, 3
                ' RSP2 / RSPduo — rsp2/rspDuo TunerParams.antennaSel / am port.
                Dim ch = SelectedRxChannelPtr(dp)
                pChanged = ch
                before = New Byte(Marshal.SizeOf(GetType(sdrplay_api_RxChannelParamsT)) - 1) {}
                Marshal.Copy(pChanged, before, 0, before.Length)
                Dim rx = Marshal.PtrToStructure(Of sdrplay_api_RxChannelParamsT)(ch)
                ' Example: port B gives amPortSel 0 and antennaSel 6; HiZ gives amPortSel 1 and
                ' antennaSel 5; A gives 0 and 5.
                If HwVersion = 2 Then
                    ' Hi-Z is routed through the AM port; antennaSel is then 6 for port B and
                    ' 5 for ports A and Hi-Z.
                    rx.rsp2TunerParams.amPortSel = If(port = AntennaPort.HiZ, 1, 0)
                    rx.rsp2TunerParams.antennaSel = If(port = AntennaPort.B, 6, 5)
                    reasonChanged = 768       ' antenna and AM port
                Else
                    ' For Tuner B nothing is changed and reasonChanged stays 0, so no Update is
                    ' sent, but ActiveAntenna is still set below.
                    If _chosenTuner = sdrplay_api_TunerSelectT.sdrplay_api_Tuner_A Then
                        rx.rspDuoTunerParams.tuner1AmPortSel = If(port = AntennaPort.HiZ, 1, 0)
                        reasonChanged = 268435456 ' sdrplay_api_Update_RspDuo_AmPortSelect
                    End If
                End If
                Marshal.StructureToPtr(rx, ch, False)
            Case Else
                ' single antenna input, nothing selectable.
        End Select

        ' Antenna can change while streaming; immediate Update is required.
        If _streaming Then
            ' Both reasons are zero for single-input models and for RSPduo Tuner B, and then no
            ' Update is issued.
            If reasonChanged <> 0 OrElse reasonDev <> 0 Then
                Try
                    Must(_Update(_device.dev, _chosenTuner, reasonChanged, reasonDev), "Update(Antenna)")
                Catch
                    ' Restores the snapshot so the native block again holds the values from before
                    ' this call, then rethrows the Update failure.
                    Marshal.Copy(before, 0, pChanged, before.Length)
                    Throw
                End Try
            End If
        End If

        ActiveAntenna = port
    End Sub
    Public ReadOnly Property DllPath As String
        Get
            Return _dllPath
        End Get
    End Property

    Public Sub New(Optional dllPath As String = Nothing)
        ' Without an explicit path the registry lookup runs here, so construction itself throws
        ' when the API is not installed.
        If Not String.IsNullOrEmpty(dllPath) Then
            _dllPath = dllPath
        Else
            _dllPath = ResolveDllPathFromRegistry()
        End If
    End Sub

    ''' <summary>
    ''' Builds InstallDir\x64\sdrplay_api.dll for a 64-bit process (IntPtr.Size = 8) or
    ''' InstallDir\x86\sdrplay_api.dll otherwise, and throws if the key, the value or the file is
    ''' missing.
    ''' </summary>
    Private Function ResolveDllPathFromRegistry() As String
        Using k = Registry.LocalMachine.OpenSubKey("SOFTWARE\SDRplay\API")
            If k Is Nothing Then Throw New Exception("SDRplay API registry key not found.")

            Dim installDir = TryCast(k.GetValue("InstallDir"), String)
            If String.IsNullOrEmpty(installDir) Then Throw New Exception("SDRplay API InstallDir not found in registry.")

            Dim archFolder = If(IntPtr.Size = 8, "x64", "x86")
            Dim dllPath = Path.Combine(installDir, archFolder, "sdrplay_api.dll")

            If Not File.Exists(dllPath) Then
                Throw New Exception("SDRplay API DLL not found: " & dllPath)
            End If

            Return dllPath
        End Using
    End Function

    Public Sub OpenApi(Optional forceDllPath As String = Nothing)
        ' Returns at once when already open, so the forceDllPath argument is ignored on a second
        ' call.
        If _opened Then Return

        If Not String.IsNullOrWhiteSpace(forceDllPath) Then
            ' Strips surrounding whitespace and any trailing directory separators before the path
            ' is checked and loaded.
            _dllPath = forceDllPath.Trim().TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        End If

        If String.IsNullOrWhiteSpace(_dllPath) Then
            _dllPath = ResolveDllPathFromRegistry()
        End If


        If Not File.Exists(_dllPath) Then
            Throw New FileNotFoundException("SDRplay API DLL not found: " & _dllPath, _dllPath)
        End If

        ' load DLL
        _hMod = LoadLibraryW(_dllPath)
        If _hMod = IntPtr.Zero Then
            ' The message includes the process bitness because a DLL built for the other
            ' architecture cannot be loaded into this process.
            Throw New Win32Exception(Marshal.GetLastWin32Error(), "LoadLibrary failed for: " & _dllPath & " (process is " & If(Environment.Is64BitProcess, "64", "32") & "-bit)")
        End If

        ' GetLastError is bound with BindProc outside any Try, so a DLL without it stops OpenApi
        ' here; GetLastErrorByType is optional and left Nothing when absent.
        _GetLastError = BindProc(Of SdrplayApi3Interop.sdrplay_api_GetLastError_t)("sdrplay_api_GetLastError")
        Try
            _GetLastErrorByType = BindProc(Of SdrplayApi3Interop.sdrplay_api_GetLastErrorByType_t)("sdrplay_api_GetLastErrorByType")  ' absent on older DLLs
        Catch
            _GetLastErrorByType = Nothing
        End Try
        ' bind API exports
        _Open = GetFn(Of sdrplay_api_Open_t)("sdrplay_api_Open") : If _Open Is Nothing Then Throw New InvalidOperationException("GetFn failed: _Open delegate is Nothing")
        _Close = GetFn(Of sdrplay_api_Close_t)("sdrplay_api_Close")
        _ApiVersionFn = GetFn(Of sdrplay_api_ApiVersion_t)("sdrplay_api_ApiVersion")
        _LockDeviceApi = GetFn(Of sdrplay_api_LockDeviceApi_t)("sdrplay_api_LockDeviceApi")
        _UnlockDeviceApi = GetFn(Of sdrplay_api_UnlockDeviceApi_t)("sdrplay_api_UnlockDeviceApi")
        _GetDevices = GetFn(Of sdrplay_api_GetDevices_t)("sdrplay_api_GetDevices")
        _SelectDevice = GetFn(Of sdrplay_api_SelectDevice_t)("sdrplay_api_SelectDevice")
        _ReleaseDevice = GetFn(Of sdrplay_api_ReleaseDevice_t)("sdrplay_api_ReleaseDevice")
        _GetDeviceParams = GetFn(Of sdrplay_api_GetDeviceParams_t)("sdrplay_api_GetDeviceParams")
        _Init = GetFn(Of sdrplay_api_Init_t)("sdrplay_api_Init")
        _Uninit = GetFn(Of sdrplay_api_Uninit_t)("sdrplay_api_Uninit")
        _Update = GetFn(Of sdrplay_api_Update_t)("sdrplay_api_Update")
        _DisableHeartbeat = GetFn(Of sdrplay_api_DisableHeartbeat_t)("sdrplay_api_DisableHeartbeat")

        ' open API session
        Dim rc = _Open()
        If rc <> sdrplay_api_ErrT.sdrplay_api_Success Then
            ' The library is unloaded and the handle cleared on failure, so a later OpenApi starts
            ' from a fresh load.
            FreeLibrary(_hMod) : _hMod = IntPtr.Zero
            Throw New ApplicationException("sdrplay_api_Open failed: " & rc.ToString())
        End If

        Dim ApiVer As Single
        ' The reported version is read but not used by the adapter.
        _ApiVersionFn(ApiVer)
        ' API is now open
        _opened = True
    End Sub

    ''' <summary>
    ''' Uninit (if streaming), ReleaseDevice with its errors swallowed, then Close, whose failure
    ''' throws. The Finally block still resets both flags and unloads the library.
    ''' </summary>
    Public Sub CloseApi()
        If Not _opened Then Return

        Try
            If _streaming Then _Uninit(_device.dev)
            If _device.dev <> IntPtr.Zero Then
                Try
                    Must(_ReleaseDevice(_device), "ReleaseDevice")
                Catch
                    ' ignore
                End Try

                _device.dev = IntPtr.Zero    ' mark as not selected
            End If
            ' Close the API session
            Must(_Close(), "Close")

        Finally
            ' Regardless: mark state and free the library handle
            _opened = False
            _streaming = False

            If _hMod <> IntPtr.Zero Then
                FreeLibrary(_hMod)
                _hMod = IntPtr.Zero
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs OpenApi if needed, selects a device under the API lock, fills the native parameters,
    ''' calls Init, then prepares the packet queue and pools. Any exception goes through
    ''' StopAndCleanup, which closes the session and unloads the DLL, so the next Start begins from
    ''' scratch.
    ''' </summary>
    Public Sub Start(sampleRateHz As Double,
                 rfHz As Double,
                 bw As sdrplay_api_Bw_MHzT,
                 ifType As sdrplay_api_If_kHzT,
                 gainReduction_dB As Integer,
                 Optional tuner As sdrplay_api_TunerSelectT = sdrplay_api_TunerSelectT.sdrplay_api_Tuner_A,
                 Optional disableHeartbeat As Boolean = True,
                 Optional antenna As AntennaPort = AntennaPort.A)

        If _streaming Then Exit Sub

        If Not _opened Then
            OpenApi()
        End If

        Try
            If disableHeartbeat Then Must(_DisableHeartbeat(), "DisableHeartbeat")
            _chosenTuner = tuner
            ' Drops packets and pending data left from an earlier session before any new callback
            ' can arrive.
            ClearQueues()

            Dim haveLock = False
            ' The lock is held only across enumeration and SelectDevice, and the Finally block
            ' releases it even when selection throws.
            Try
                ' serialize device selection/use: lock + GetDevices + SelectDevice
                Must(_LockDeviceApi(), "LockDeviceApi")
                haveLock = True

                Dim devices = GetDeviceList()
                If devices Is Nothing OrElse devices.Length = 0 Then
                    Throw New InvalidOperationException("No SDRplay devices found by API.")
                End If

                ' pick the first *available* device
                Dim chosen = -1
                For i = 0 To devices.Length - 1
                    ' An entry counts when the low byte of valid32 is non-zero; an RSPduo (hw 3)
                    ' counts only if its Master bit is set. Example: an RSPduo in Single_Tuner
                    ' mode (1 And 4 = 0) is skipped and a version-2 device at index 1 is chosen.
                    If (devices(i).valid32 And &HFF) <> 0 Then
                        If (devices(i).hwVer32 And &HFF) <> 3 OrElse
                        (devices(i).rspDuoMode And sdrplay_api_RspDuoModeT.sdrplay_api_RspDuoMode_Master) <> 0 Then
                            chosen = i : Exit For
                        End If
                    End If
                Next
                If chosen < 0 Then Throw New InvalidOperationException("No available SDRplay device can be selected. An RSPduo must be free and offer single-tuner/master mode; close any other application using it.")

                _device = devices(chosen)
                If tuner <> sdrplay_api_TunerSelectT.sdrplay_api_Tuner_A AndAlso
                tuner <> sdrplay_api_TunerSelectT.sdrplay_api_Tuner_B Then
                    Throw New ArgumentException("Select Tuner 1 or Tuner 2.")
                End If

                ' Only an RSPduo keeps the caller's tuner; every other model is driven on Tuner A
                ' whatever was requested.
                _chosenTuner = If((_device.hwVer32 And &HFF) = 3,
                                tuner,
                                sdrplay_api_TunerSelectT.sdrplay_api_Tuner_A)

                _device.tuner = _chosenTuner

                If (_device.hwVer32 And &HFF) = 3 Then ' RSPduo
                    ' An RSPduo is requested in single-tuner mode with its duo sample frequency
                    ' set to 0 before SelectDevice.
                    _device.rspDuoMode = sdrplay_api_RspDuoModeT.sdrplay_api_RspDuoMode_Single_Tuner
                    _device.rspDuoSampleFreq = 0
                End If

                ' _device is passed ByRef, so the native side writes the device handle into
                ' _device.dev that later calls use.
                Must(_SelectDevice(_device), "SelectDevice")
            Finally
                If haveLock Then
                    Must(_UnlockDeviceApi(), "UnlockDeviceApi")
                End If
            End Try

            If _device.dev = IntPtr.Zero Then
                Throw New InvalidOperationException("SelectDevice succeeded but device handle is NULL (dev=0).")
            End If

            ' GetDeviceParams writes the parameter block pointer straight into _deviceParamsPtr.
            Must(_GetDeviceParams(_device.dev, _deviceParamsPtr), "GetDeviceParams")
            If _deviceParamsPtr = IntPtr.Zero Then
                Throw New InvalidOperationException("GetDeviceParams returned NULL deviceParams pointer.")
            End If

            Dim dp = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_DeviceParamsT)(_deviceParamsPtr)
            ' SelectedRxChannelPtr throws on its own if the chosen channel pointer is zero, before
            ' the devParams check below.
            Dim rxCh = SelectedRxChannelPtr(dp)

            If dp.devParams = IntPtr.Zero Then
                Throw New InvalidOperationException("DeviceParams missing required pointers (devParams/rxChannelA).")
            End If

            ' dev params: fs
            Dim dev = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_DevParamsT)(dp.devParams)
            dev.fsFreq.fsHz = sampleRateHz
            dev.fsFreq.syncUpdate = 0
            dev.fsFreq.reCal = 0
            Marshal.StructureToPtr(dev, dp.devParams, False)

            ' rx channel basics
            Dim rx = Marshal.PtrToStructure(Of sdrplay_api_RxChannelParamsT)(rxCh)
            rx.tunerParams.rfFreq.rfHz = rfHz
            rx.tunerParams.rfFreq.syncUpdate = 0
            rx.tunerParams.bwType = bw
            rx.tunerParams.ifType = ifType

            ' Clamped to 0..59, for example -5 becomes 0 and 70 becomes 59.
            Dim gr As Integer = Math.Max(0, Math.Min(59, gainReduction_dB))
            rx.tunerParams.gain.gRdB = gr
            rx.tunerParams.gain.LNAstate = 0
            rx.tunerParams.gain.syncUpdate = 0

            rx.tunerParams.gain.minGr = sdrplay_api_MinGainReductionT.sdrplay_api_EXTENDED_MIN_GR

            ' Disable AGC
            rx.ctrlParams.agc.enable = sdrplay_api_AgcControlT.sdrplay_api_AGC_DISABLE
            rx.ctrlParams.agc.syncUpdate = 0

            ' Enable DC offset + IQ imbalance correction
            rx.ctrlParams.dcOffset.DCenable = 1
            rx.ctrlParams.dcOffset.IQenable = 1

            Marshal.StructureToPtr(rx, rxCh, False)

            ' _streaming is still False here, so SetAntenna only writes the native block and Init
            ' applies it. An antenna the model does not offer is silently replaced by A.
            SetAntenna(If(SupportsAntenna(HwVersion, _chosenTuner, antenna),
                        antenna,
                        AntennaPort.A))


            ' callbacks
            _cbA = AddressOf StreamA_Callback
            _cbEvt = AddressOf Event_Callback
            _cbFns = New SdrplayApi3Interop.sdrplay_api_CallbackFnsT() With {
            .StreamACbFn = Marshal.GetFunctionPointerForDelegate(_cbA),
            .StreamBCbFn = Marshal.GetFunctionPointerForDelegate(_cbA), ' tie both
            .EventCbFn = Marshal.GetFunctionPointerForDelegate(_cbEvt)
            }

            ' No callback context is passed. On failure the native error details are fetched
            ' before Must throws.
            Dim rc = _Init(_device.dev, _cbFns, IntPtr.Zero)
            If rc <> sdrplay_api_ErrT.sdrplay_api_Success Then
                DumpLastError("Init failed")
            End If
            Must(rc, "Init")

            ' packet length is chosen after Init
            Dim dev2 = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_DevParamsT)(dp.devParams)
            _samplesPerPkt = CInt(dev2.samplesPerPkt)
            If _samplesPerPkt <= 0 Then _samplesPerPkt = 4096

            ' FIFO queue bounded at _maxPackets; the callback adds with TryAdd so it never blocks
            ' the native thread.
            _packets = New BlockingCollection(Of IQPacket)(New ConcurrentQueue(Of IQPacket), _maxPackets)

            Dim prealloc As Integer = Math.Min(_maxPackets + 8, 32)
            For pk = 1 To prealloc
                _poolI.Add(New Short(_samplesPerPkt - 1) {})
                _poolQ.Add(New Short(_samplesPerPkt - 1) {})
            Next

            ' Set last, so ReadPacket returns NotInitialised and setters skip Update until the
            ' whole stream is ready.
            _streaming = True

        Catch ex As Exception
            StopAndCleanup("Start failed: " & ex.Message)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Needs a running stream; returns the value actually written, for example 65 gives 59.
    ''' </summary>
    Public Function SetGainReduction(gainReduction_dB As Integer) As Integer
        Dim gr = Math.Max(0, Math.Min(59, gainReduction_dB))

        If Not _streaming OrElse _device.dev = IntPtr.Zero OrElse _deviceParamsPtr = IntPtr.Zero OrElse _Update Is Nothing Then
            Throw New InvalidOperationException("Cannot change gain reduction before the SDRplay stream is initialized.")
        End If

        Dim deviceParams = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_DeviceParamsT)(_deviceParamsPtr)
        Dim rxChannel = SelectedRxChannelPtr(deviceParams)
        Dim rx = Marshal.PtrToStructure(Of sdrplay_api_RxChannelParamsT)(rxChannel)

        rx.tunerParams.gain.gRdB = gr
        rx.tunerParams.gain.minGr = sdrplay_api_MinGainReductionT.sdrplay_api_EXTENDED_MIN_GR
        rx.tunerParams.gain.syncUpdate = 0
        Marshal.StructureToPtr(rx, rxChannel, False)

        Must(_Update(_device.dev, _chosenTuner, 32768, 0), "Update(Tuner_Gr)")
        Return gr
    End Function

    ''' <summary>
    ''' Needs only a selected device and its parameters, not a running stream. The native block is
    ''' updated in every case, and Update is sent only while streaming. Returns True when the value
    ''' was written; for a model without Bias-T it returns True only for a disable request.
    ''' </summary>
    Public Function SetBiasT(enabled As Boolean) As Boolean
        If _device.dev = IntPtr.Zero OrElse _deviceParamsPtr = IntPtr.Zero OrElse _Update Is Nothing Then
            Throw New InvalidOperationException("Cannot change Bias-T before an SDRplay device is initialized.")
        End If

        Dim enable As Byte = CByte(If(enabled, 1, 0))
        Dim reasonChanged As Integer = 0
        Dim reasonDev As Integer = 0
        Dim deviceParams = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_DeviceParamsT)(_deviceParamsPtr)

        If Not SupportsBiasT Then
            ' This model has no Bias-T. Turning it off is harmless; reject only an enable request.
            Return Not enabled
        End If

        Select Case HwVersion
            Case 2
                Dim rxChannel = SelectedRxChannelPtr(deviceParams)
                Dim rx = Marshal.PtrToStructure(Of sdrplay_api_RxChannelParamsT)(rxChannel)
                rx.rsp2TunerParams.biasTEnable = enable
                Marshal.StructureToPtr(rx, rxChannel, False)
                reasonChanged = &H80
            Case 3
                Dim rxChannel = SelectedRxChannelPtr(deviceParams)
                Dim rx = Marshal.PtrToStructure(Of sdrplay_api_RxChannelParamsT)(rxChannel)
                rx.rspDuoTunerParams.biasTEnable = enable
                Marshal.StructureToPtr(rx, rxChannel, False)
                reasonChanged = &H8000000
            ' On these models Bias-T lives in devParams rather than the tuner block, so its reason
            ' goes in the second Update argument instead of reasonChanged.
            Case 4, 7
                If deviceParams.devParams = IntPtr.Zero Then
                    Throw New InvalidOperationException("SDRplay device parameters are unavailable.")
                End If
                Dim dev = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_DevParamsT)(deviceParams.devParams)
                dev.rspDxParams.biasTEnable = enable
                Marshal.StructureToPtr(dev, deviceParams.devParams, False)
                reasonDev = &H2
            Case 1
                Return False
            Case 5
                Return False
            Case 6, 255
                Dim rxChannel = SelectedRxChannelPtr(deviceParams)
                Dim rx = Marshal.PtrToStructure(Of sdrplay_api_RxChannelParamsT)(rxChannel)
                rx.rsp1aTunerParams.biasTEnable = enable
                Marshal.StructureToPtr(rx, rxChannel, False)
                reasonChanged = &H10
            Case Else
                Return False
        End Select

        ' While stopped the value stays in the native block without an Update.
        If _streaming Then Must(_Update(_device.dev, _chosenTuner, reasonChanged, reasonDev), "Update(BiasT)")
        Return True
    End Function

    ''' <summary>
    ''' Tuner_B selects rxChannelB and anything else selects rxChannelA; a zero pointer throws
    ''' instead of being dereferenced.
    ''' </summary>
    Private Function SelectedRxChannelPtr(dp As SdrplayApi3Interop.sdrplay_api_DeviceParamsT) As IntPtr
        Dim channel = If(_chosenTuner = sdrplay_api_TunerSelectT.sdrplay_api_Tuner_B, dp.rxChannelB, dp.rxChannelA)
        If channel = IntPtr.Zero Then Throw New InvalidOperationException("SDRplay tuner parameters are unavailable.")
        Return channel
    End Function

    ''' <summary>
    ''' Arrays go back whatever their length; the callback discards any whose length does not match
    ''' the current block.
    ''' </summary>
    Private Sub ReturnToPool(p As IQPacket)
        If p Is Nothing Then Return
        If p.I IsNot Nothing Then _poolI.Add(p.I)
        If p.Q IsNot Nothing Then _poolQ.Add(p.Q)
    End Sub

    ''' <summary>
    ''' Each step runs in its own Try with errors swallowed, so later steps run even if earlier ones
    ''' fail. The library is unloaded and the core delegates are cleared, and OpenApi rebinds them
    ''' on the next Start.
    ''' </summary>
    Public Sub StopAndCleanup(Optional reason As String = Nothing)
        ' 1) Uninit (ignore errors)
        Try
            If _streaming AndAlso _Uninit IsNot Nothing AndAlso _device.dev <> IntPtr.Zero Then
                _Uninit(_device.dev)
            End If
        Catch ex As Exception
        End Try
        _streaming = False
        ' 2) Release/deselect device (ignore errors)
        Try
            ' A non-empty serial number is the test for "a device was selected"; the device handle
            ' is cleared below either way.
            If _ReleaseDevice IsNot Nothing AndAlso Not String.IsNullOrEmpty(_device.SerNo) Then
                _ReleaseDevice(_device)
            End If

        Catch ex As Exception
        End Try
        ' With dev zero, the guards in SetGainReduction and SetBiasT reject later calls.
        _device.dev = IntPtr.Zero

        ' 3) Close API (ignore errors)
        Try
            If _Close IsNot Nothing Then
                _Close()
            End If

        Catch ex As Exception
        End Try
        _opened = False

        ' The pointer referred to memory owned by the closed session, so it is cleared.
        _deviceParamsPtr = IntPtr.Zero

        Try
            If _hMod <> IntPtr.Zero Then
                Kernel32.FreeLibrary(_hMod)
                _hMod = IntPtr.Zero    ' so DllPath/Init can reload later
            End If

        Catch ex As Exception
        End Try

        _Open = Nothing
        _Close = Nothing
        _Init = Nothing
        _Uninit = Nothing
        _GetDevices = Nothing
        _SelectDevice = Nothing
        _ReleaseDevice = Nothing
        _GetDeviceParams = Nothing
        _LockDeviceApi = Nothing
        _UnlockDeviceApi = Nothing

    End Sub

    ''' <summary>
    ''' Same Uninit, ReleaseDevice, Close order as StopAndCleanup, but it also clears queued
    ''' packets. Because _opened ends False, the next Start calls OpenApi again.
    ''' </summary>
    Public Sub [Stop](Optional reason As String = Nothing)
        ' If the API was never successfully opened, there is nothing to do
        If Not _opened Then
            ' Nothing native to undo when the API was never opened; only local queues and the
            ' streaming flag are reset.
            ClearQueues()
            _streaming = False
            Exit Sub
        End If

        Try
            Try
                If _Uninit IsNot Nothing AndAlso _device.dev <> IntPtr.Zero Then
                    _Uninit(_device.dev)
                End If
            Catch ex As Exception
            End Try

            Try
                If _ReleaseDevice IsNot Nothing AndAlso Not String.IsNullOrEmpty(_device.SerNo) Then
                    _ReleaseDevice(_device)
                End If
            Catch ex As Exception
            End Try

            _device.dev = IntPtr.Zero

            Try
                ' Close API
                If _Close IsNot Nothing Then _Close()
            Catch ex As Exception
            End Try

        Finally
            _streaming = False
            _opened = False
            ClearQueues()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the native error info after a failed Init. When the by-type export exists it is
    ''' queried first.
    ''' </summary>
    Private Sub DumpLastError(context As String)
        If _GetLastError Is Nothing Then Return
        If _GetLastErrorByType IsNot Nothing Then
            Dim lastSub As ULong = 0
            _GetLastErrorByType(_device, 0, lastSub)
            Dim pErr = _GetLastError(_device)
            If pErr <> IntPtr.Zero Then
                Dim info = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_ErrorInfoT)(pErr)
            End If
            Return
        End If

        Dim p = _GetLastError(_device)
        If p <> IntPtr.Zero Then
            Dim info = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_ErrorInfoT)(p)

        End If

    End Sub

    ''' <summary>
    ''' Fills exactly dstI.Length samples, drawing from as many queued packets as needed and keeping
    ''' any remainder in _pendingPacket for the next call. timeoutMs bounds the whole call, not each
    ''' wait. The ByRef values describe the first returned sample and the change flags of every
    ''' packet used.
    ''' </summary>
    Public Function ReadPacket(dstI() As Short, dstQ() As Short,
                               ByRef firstSampleNum As UInteger,
                               ByRef grChanged As Integer,
                               ByRef rfChanged As Integer,
                               ByRef fsChanged As Integer,
                               Optional timeoutMs As Integer = 1000) As sdrplay_api_ErrT

        If Not _streaming Then Return sdrplay_api_ErrT.sdrplay_api_NotInitialised
        ' Mismatched buffer lengths tear down the whole session before throwing.
        If dstQ.Length <> dstI.Length Then
            StopAndCleanup("ReadPacket failed: ")
            Throw New ArgumentException("dstQ must be same length as dstI")
        End If

        Dim sw = Stopwatch.StartNew()
        Dim filled As Integer = 0
        Dim haveAnchor = False

        Do While filled < dstI.Length
            ' A new packet is needed when none is pending or the pending one is fully read; the
            ' finished one's arrays go back to the pools.
            If _pendingPacket Is Nothing OrElse _pendingOffset >= _pendingPacket.Count Then
                If _pendingPacket IsNot Nothing Then ReturnToPool(_pendingPacket)
                _pendingPacket = Nothing
                _pendingOffset = 0

                ' Time left from the overall budget, for example timeoutMs 1000 with 600 ms
                ' elapsed waits at most 400 ms.
                Dim remaining = Math.Max(0, timeoutMs - CInt(sw.ElapsedMilliseconds))
                ' On timeout the part already copied is zeroed and Fail is returned, so a partial
                ' read never looks like data.
                If remaining = 0 OrElse Not _packets.TryTake(_pendingPacket, remaining) Then
                    If filled > 0 Then
                        Array.Clear(dstI, 0, filled)
                        Array.Clear(dstQ, 0, filled)
                    End If

                    Return sdrplay_api_ErrT.sdrplay_api_Fail
                End If

                ' Rejects packets with missing arrays, a zero Count, or arrays shorter than Count
                ' before any copying.
                Dim validFrame As Boolean =
                (_pendingPacket.I IsNot Nothing AndAlso _pendingPacket.Q IsNot Nothing AndAlso
                _pendingPacket.Count > 0 AndAlso
                _pendingPacket.I.Length >= _pendingPacket.Count AndAlso
                _pendingPacket.Q.Length >= _pendingPacket.Count)

                If Not validFrame Then
                    Static invalidFrames As Long
                    Threading.Interlocked.Increment(invalidFrames)

                    ReturnToPool(_pendingPacket)
                    _pendingPacket = Nothing
                    Continue Do
                End If


                ' A packet whose samples are all zero is dropped, so the next returned sample
                ' number can jump past it.
                Dim hasNonZero As Boolean = False
                For i = 0 To _pendingPacket.Count - 1
                    If _pendingPacket.I(i) <> 0 OrElse _pendingPacket.Q(i) <> 0 Then
                        hasNonZero = True
                        Exit For
                    End If
                Next

                If Not hasNonZero Then
                    Static silentFrames As Long
                    Threading.Interlocked.Increment(silentFrames)

                    ReturnToPool(_pendingPacket)
                    _pendingPacket = Nothing
                    Continue Do
                End If

            End If

            ' 32-bit anchor of the first returned sample, for example FirstSampleNum 4294967290
            ' with offset 10 gives 4294967300 And &HFFFFFFFF = 4.
            If Not haveAnchor Then
                ' First returned sample from a valid SDR packet.
                firstSampleNum = CUInt((_pendingPacket.FirstSampleNum + CULng(_pendingOffset)) And &HFFFFFFFFUL)
                grChanged = _pendingPacket.GrChanged
                rfChanged = _pendingPacket.RfChanged
                fsChanged = _pendingPacket.FsChanged
                haveAnchor = True
            Else
                ' Change flags of later packets in the same read are ORed in, so a change in any
                ' of them is reported.
                grChanged = grChanged Or _pendingPacket.GrChanged
                rfChanged = rfChanged Or _pendingPacket.RfChanged
                fsChanged = fsChanged Or _pendingPacket.FsChanged
            End If

            ' Example: a packet with Count 4096 at offset 1000 and a 2048-sample buffer copies
            ' 2048, leaving offset 3048 for the next call.
            Dim toCopy = Math.Min(_pendingPacket.Count - _pendingOffset, dstI.Length - filled)
            Array.Copy(_pendingPacket.I, _pendingOffset, dstI, filled, toCopy)
            Array.Copy(_pendingPacket.Q, _pendingOffset, dstQ, filled, toCopy)

            _pendingOffset += toCopy
            filled += toCopy
        Loop


        Return sdrplay_api_ErrT.sdrplay_api_Success
    End Function

    ''' <summary>
    ''' Runs on a native API thread; every exception is caught so none propagates into native code.
    ''' </summary>
    Private Sub StreamA_Callback(xi As IntPtr, xq As IntPtr, pParams As IntPtr,
                             numSamples As UInteger, reset As UInteger, cbContext As IntPtr)

        ' Counted before any filtering, so empty and gated blocks are included.
        Interlocked.Increment(_packetCount)

        If numSamples = 0UI Then Return
        ' While consumption is disabled blocks are dropped, and _nextSampleNum does not advance.
        If Volatile.Read(_consumeEnabled) = 0 Then Return
        Try


            Dim nLong As Integer = CInt(numSamples)
            Dim iArr As Short() = Nothing
            Dim qArr As Short() = Nothing

            ' Reuse arrays from the pool if sizes match, otherwise reallocate
            If Not _poolI.TryTake(iArr) OrElse iArr Is Nothing OrElse iArr.Length <> nLong Then
                iArr = New Short(nLong - 1) {}
            End If

            If Not _poolQ.TryTake(qArr) OrElse qArr Is Nothing OrElse qArr.Length <> nLong Then
                qArr = New Short(nLong - 1) {}
            End If

            ' streaming data into temp. arrays
            Marshal.Copy(xi, iArr, 0, nLong)
            Marshal.Copy(xq, qArr, 0, nLong)

            ' --- Get callback params (gr/rf/fs changed etc.) ---
            Dim grChanged As Integer = 0
            Dim rfChanged As Integer = 0
            Dim fsChanged As Integer = 0

            If pParams <> IntPtr.Zero Then
                Dim p = Marshal.PtrToStructure(Of sdrplay_api_StreamCbParamsT)(pParams)
                grChanged = p.grChanged
                rfChanged = p.rfChanged
                fsChanged = p.fsChanged
            End If

            ' A reset from the API restarts numbering, so this packet's first sample is 0.
            If reset <> 0UI Then
                _nextSampleNum = 0UL
            End If

            ' Example: two 4096-sample blocks are numbered 0 and 4096, and the counter then stands
            ' at 8192.
            Dim firstSampleNum As ULong = _nextSampleNum

            ' Advance by the actual packet length (samplesPerPkt)
            _nextSampleNum += CULng(nLong)

            Dim pkt As New IQPacket() With {
                .I = iArr,
                .Q = qArr,
                .Count = nLong,
                .FirstSampleNum = firstSampleNum,
                .GrChanged = grChanged,
                .RfChanged = rfChanged,
                .FsChanged = fsChanged
            }

            ' Enqueue packet
            If Not _packets.TryAdd(pkt) Then
                ' Queue full: drop the oldest packet and retry once.
                Dim oldest As IQPacket = Nothing
                ' TryAdd returns at once when the queue is full; the oldest packet is then removed
                ' and its arrays pooled. If the retry also fails, the new packet's arrays are
                ' pooled and its samples lost.
                If _packets.TryTake(oldest) Then
                    Static droppedPackets As Long
                    Threading.Interlocked.Increment(droppedPackets)
                    ReturnToPool(oldest)
                End If
                If Not _packets.TryAdd(pkt) Then ReturnToPool(pkt)
            End If


        Catch
            ' keep the API callback thread alive if an exceptional frame arrives
        End Try
    End Sub

    ''' <summary>
    ''' Every API event (gain change, overload, removal, RSPduo mode change) is accepted and ignored
    ''' here.
    ''' </summary>
    Private Sub Event_Callback(eventId As UInteger, tuner As UInteger, params As IntPtr, cbContext As IntPtr)
    End Sub

    ''' <summary>
    ''' Reads up to 16 devices into a zeroed native buffer laid out with a fixed per-entry size for
    ''' each bitness. Example: a 64-bit process uses 104 * 16 = 1664 bytes, and entry 2 is read at
    ''' offset 208.
    ''' </summary>
    Private Function GetDeviceList() As SdrplayApi3Interop.sdrplay_api_DeviceT()
        Dim arr As SdrplayApi3Interop.sdrplay_api_DeviceT()
        Dim devSize As Integer = If(IntPtr.Size = 8, 104, 92)  ' native size of sdrplay_api_DeviceT
        Dim buf As IntPtr = Marshal.AllocHGlobal(devSize * 16)
        Try
            ' Every byte is cleared so unfilled entries read as zeros.
            For i = 0 To devSize * 16 - 1
                Marshal.WriteByte(buf, i, 0)
            Next
            Dim n As UInt32 = 0UI
            Dim rc = _GetDevices(buf, n, 16UI)
            ' A failing call or a zero count yields an empty array, which Start turns into "No
            ' SDRplay devices found".
            If rc <> sdrplay_api_ErrT.sdrplay_api_Success Then
                Return System.Array.Empty(Of SdrplayApi3Interop.sdrplay_api_DeviceT)()
            End If
            Dim count = CInt(n)
            If count <= 0 Then
                Return System.Array.Empty(Of SdrplayApi3Interop.sdrplay_api_DeviceT)()
            End If
            arr = New SdrplayApi3Interop.sdrplay_api_DeviceT(count - 1) {}
            For i = 0 To count - 1
                Dim p = IntPtr.Add(buf, i * devSize)
                arr(i) = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_DeviceT)(p)
            Next
        Finally
            ' The buffer is freed on every path, including the early returns above.
            Marshal.FreeHGlobal(buf)
        End Try
        Return arr
    End Function

    ''' <summary>
    ''' Empties the sample queues and then the packet queue, pooling the packets' arrays.
    ''' </summary>
    Private Sub ClearQueues()
        Dim dump As Short() = Nothing
        While _qI.TryDequeue(dump) : End While
        While _qQ.TryDequeue(dump) : End While
        ClearPacketQueue()
    End Sub

    ''' <summary>
    ''' Pools the pending packet and everything still queued; with no packet queue yet, only the
    ''' pending packet is handled.
    ''' </summary>
    Private Sub ClearPacketQueue()
        If _pendingPacket IsNot Nothing Then
            ReturnToPool(_pendingPacket)
            _pendingPacket = Nothing
            _pendingOffset = 0
        End If

        Dim q = _packets
        If q IsNot Nothing Then
            Dim p As IQPacket = Nothing
            While q.TryTake(p)
                ReturnToPool(p)
                p = Nothing
            End While
        End If
    End Sub

    ''' <summary>
    ''' Probes Program Files\SDRplay\API\&lt;x64|x86&gt;, then the x86 Program Files folder, then
    ''' the registry InstallDir. Registry errors are swallowed, and FileNotFoundException is thrown
    ''' when none of them has the DLL.
    ''' </summary>
    Private Function ResolveSdrplayDllPath() As String
        Dim pf = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        Dim baseDir = Path.Combine(pf, "SDRplay", "API")

        Dim arch = If(Environment.Is64BitProcess, "x64", "x86")
        Dim p64 = Path.Combine(baseDir, arch, "sdrplay_api.dll")
        If File.Exists(p64) Then Return p64

        Dim pf86 = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
        Dim p86 = Path.Combine(Path.Combine(pf86, "SDRplay", "API"), "x86", "sdrplay_api.dll")
        If File.Exists(p86) Then Return p86

        ' Fallback: registry
        Try
            Using k = Registry.LocalMachine.OpenSubKey("SOFTWARE\SDRplay\API")
                If k IsNot Nothing Then
                    Dim installDir = TryCast(k.GetValue("InstallDir"), String)
                    If Not String.IsNullOrWhiteSpace(installDir) Then
                        Dim pReg = Path.Combine(installDir, If(Environment.Is64BitProcess, "x64", "x86"), "sdrplay_api.dll")
                        If File.Exists(pReg) Then Return pReg
                    End If
                End If
            End Using
        Catch
        End Try

        Throw New FileNotFoundException(
        "Could not locate sdrplay_api.dll. Install SDRplay API v3.x, " &
        "or pass forceDllPath to OpenApi().")
    End Function

    ''' <summary>
    ''' Throws MissingMethodException when the export is absent; unlike BindProc it does not check
    ''' _hMod first.
    ''' </summary>
    Private Function GetFn(Of T)(name As String) As T
        Dim p = GetProcAddress(_hMod, name)
        If p = IntPtr.Zero Then Throw New MissingMethodException("GetProcAddress failed for: " & name)
        ' GetDelegateForFunctionPointer returns Delegate and T is unconstrained, so the result
        ' goes through Object before the cast.
        Return DirectCast(CObj(Marshal.GetDelegateForFunctionPointer(p, GetType(T))), T)
    End Function

    ''' <summary>
    ''' Example: rc 14 produces "rc=14 (sdrplay_api_ServiceNotResponding)" in the exception message.
    ''' </summary>
    Private Sub Must(rc As sdrplay_api_ErrT, what As String)
        If rc <> sdrplay_api_ErrT.sdrplay_api_Success Then Throw New InvalidOperationException("SDRplay API call failed: " & what & " rc=" & CInt(rc).ToString() & " (" & rc.ToString() & ")")
    End Sub

    Private Function BindProc(Of T)(procName As String) As T
        ' Refuses to bind without a loaded library, and throws EntryPointNotFoundException for a
        ' missing export, which OpenApi catches for the optional GetLastErrorByType.
        If _hMod = IntPtr.Zero Then Throw New InvalidOperationException("DLL not loaded (_hMod=0).")
        Dim p = GetProcAddress(_hMod, procName)
        If p = IntPtr.Zero Then Throw New EntryPointNotFoundException("Export not found: " & procName)
        Return DirectCast(CObj(Marshal.GetDelegateForFunctionPointer(p, GetType(T))), T)
    End Function


#End Region

End Class
