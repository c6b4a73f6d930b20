' Checks whether the SDRplay API v3 library can be loaded and its devices listed, and writes a
' text report to SDRplayProbe.log in the user's Personal folder. TestApi3Probe reads the install
' directory from the registry and loads the DLL that matches the process bitness. It then resolves
' three exports, binds them as Cdecl delegates and calls Open, GetDevices and Close in that order
' before freeing the library. The report collects in one StringBuilder, and each exit path writes
' it to the log and shows a message box.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Module DebugProbes

    <DllImport("kernel32", EntryPoint:="GetProcAddress", CharSet:=CharSet.Ansi, SetLastError:=True)>
    Private Function GetProcAddress(h As IntPtr, name As String) As IntPtr
    End Function

    Public Sub TestApi3Probe()
        Dim logPath As String = System.IO.Path.Combine(
                                Environment.GetFolderPath(Environment.SpecialFolder.Personal),
                                "SDRplayProbe.log")
        Dim sb As New System.Text.StringBuilder()

        Dim hLib As IntPtr = IntPtr.Zero
        Dim openOk As Boolean = False

        Try
            sb.AppendLine("=== SDRplay v3 Probe ===")
            sb.AppendLine("Time: " & DateTime.Now.ToString("s"))
            sb.AppendLine("Process bitness: " & If(Environment.Is64BitProcess, "x64", "x86"))

            ' --- 1) Find install dir from registry (prefer 64-bit key on 64-bit OS)
            Dim installDir As String = Nothing
            Using rk = Registry.LocalMachine.OpenSubKey("SOFTWARE\SDRplay\Service\API")
                If rk IsNot Nothing Then installDir = TryCast(rk.GetValue("Install_Dir"), String)
            End Using
            ' The WOW6432Node key is tried only when the first key is missing or its Install_Dir
            ' value is empty.
            If String.IsNullOrEmpty(installDir) Then
                ' Fallback: 32-bit view key (useful on some installs)
                Using rk32 = Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\SDRplay\Service\API")
                    If rk32 IsNot Nothing Then installDir = TryCast(rk32.GetValue("Install_Dir"), String)
                End Using
            End If

            If String.IsNullOrEmpty(installDir) Then
                sb.AppendLine("ERROR: Install_Dir not found in registry.")
                System.IO.File.WriteAllText(logPath, sb.ToString())
                MsgBox("Install_Dir not found in registry." & vbCrLf & "See " & logPath, MsgBoxStyle.Critical)
                Exit Sub
            End If

            ' --- 2) Build dll path per bitness
            Dim archSub = If(Environment.Is64BitProcess, "x64", "x86")
            ' The path is built as <Install_Dir>\x64\sdrplay_api.dll for a 64-bit process and
            ' <Install_Dir>\x86\sdrplay_api.dll otherwise.
            Dim dllPath = System.IO.Path.Combine(installDir, archSub, "sdrplay_api.dll")
            sb.AppendLine("DLL path: " & dllPath)
            sb.AppendLine("DLL exists: " & System.IO.File.Exists(dllPath).ToString())

            ' --- 3) OS probe (prevents “silent death” if load fails)
            hLib = Kernel32.LoadLibrary(dllPath)
            ' A zero handle throws, so the outer Catch replaces the log with the exception text
            ' instead of the report built so far.
            If hLib = IntPtr.Zero Then
                Throw New Exception("LoadLibrary failed")
            End If
            openOk = True
            If hLib = IntPtr.Zero Then
                sb.AppendLine("ERROR: LoadLibrary failed.")
                System.IO.File.WriteAllText(logPath, sb.ToString())
                MsgBox("LoadLibrary failed." & vbCrLf & "See " & logPath, MsgBoxStyle.Critical)
                Exit Sub
            Else
                sb.AppendLine("LoadLibrary OK.")
            End If

            ' --- 4) Resolve a few exports
            Dim pOpen = GetProcAddress(hLib, "sdrplay_api_Open")
            Dim pClose = GetProcAddress(hLib, "sdrplay_api_Close")
            Dim pGetDevices = GetProcAddress(hLib, "sdrplay_api_GetDevices")

            If pOpen = IntPtr.Zero OrElse pClose = IntPtr.Zero OrElse pGetDevices = IntPtr.Zero Then
                sb.AppendLine("ERROR: Missing exports (Open/Close/GetDevices).")
                File.WriteAllText(logPath, sb.ToString())
                MsgBox("Missing required exports in the DLL." & vbCrLf & "See " & logPath, MsgBoxStyle.Critical)
                ' The inner Finally is not yet in effect here, so this early exit must free the
                ' library itself.
                Kernel32.FreeLibrary(hLib)
                Exit Sub
            End If

            ' --- 5) Bind, call Open / GetDevices / Close
            Dim opn = Marshal.GetDelegateForFunctionPointer(Of sdrplay_api_Open_t)(pOpen)
            Dim cls As sdrplay_api_Close_t = Marshal.GetDelegateForFunctionPointer(Of sdrplay_api_Close_t)(pClose)
            Dim getDev As sdrplay_api_GetDevices_t = Marshal.GetDelegateForFunctionPointer(Of sdrplay_api_GetDevices_t)(pGetDevices)

            Dim rcOpen As Integer = opn()
            sb.AppendLine("Open rc=" & rcOpen.ToString())
            ' A failed Open exits before the inner Try, so Close is never called for an Open that
            ' did not succeed.
            If rcOpen <> 0 Then ' 0 = sdrplay_api_Success
                File.WriteAllText(logPath, sb.ToString())
                MsgBox("sdrplay_api_Open failed rc=" & rcOpen & vbCrLf & "See " & logPath, MsgBoxStyle.Critical)
                Kernel32.FreeLibrary(hLib)
                Exit Sub
            End If

            ' The buffer holds room for eight device structures laid out back to back. For
            ' example, a devSize of 100 gives 800 bytes, and device i starts at byte offset i *
            ' 100.
            Dim maxDevs As Integer = 8
            Dim devSize As Integer = Marshal.SizeOf(GetType(SdrplayApi3Interop.sdrplay_api_DeviceT))
            Dim totalSize As Integer = devSize * maxDevs
            Dim pDevs As IntPtr = Marshal.AllocHGlobal(totalSize)
            Try
                ' Zero-fills the unmanaged buffer one byte at a time, because AllocHGlobal does
                ' not clear the memory it returns.
                For i As Integer = 0 To totalSize - 1
                    Marshal.WriteByte(pDevs, i, 0)
                Next
                Dim numDevs As UInteger = 0
                ' numDevs is passed ByRef, so the API writes the device count into it, and maxDevs
                ' tells it how many entries the buffer can hold.
                Dim rcGet As Integer = getDev(pDevs, numDevs, CUInt(maxDevs))
                sb.AppendLine("GetDevices rc=" & rcGet.ToString() & " count=" & numDevs.ToString())

                ' Math.Min keeps reads inside the buffer: a reported count of 10 reads only
                ' entries 0 to 7, and a count of 0 gives an empty loop.
                For i As Integer = 0 To Math.Min(CInt(numDevs), maxDevs) - 1
                    Dim ptr = IntPtr.Add(pDevs, i * devSize)
                    Dim d = Marshal.PtrToStructure(Of SdrplayApi3Interop.sdrplay_api_DeviceT)(ptr)
                    sb.AppendLine($"  [{i}] SerNo='{NullSafe(d.SerNo)}' hwVer={d.hwVer32} tuner={d.tuner} mode={d.rspDuoMode} fsReq={d.rspDuoSampleFreq} dev=0x{d.dev.ToString("X")}")
                Next
            Finally
                ' Always try to close
                If openOk Then
                    Try
                        cls()
                    Catch
                        ' Ignore Close failure (already closed/not open)
                    End Try
                End If
                If hLib <> IntPtr.Zero Then
                    Kernel32.FreeLibrary(hLib)
                    hLib = IntPtr.Zero
                End If
            End Try

            ' Only the success path reaches this line, and it overwrites any earlier log with the
            ' full report.
            System.IO.File.WriteAllText(logPath, sb.ToString())
            MsgBox("Probe finished." & vbCrLf & "See " & logPath, MsgBoxStyle.Information)

        Catch ex As Exception
            Try
                ' The write is wrapped in its own Try, so a failed write still lets the message
                ' box below appear.
                File.WriteAllText(logPath, "EXCEPTION: " & ex.ToString())
            Catch
            End Try
            MsgBox("Probe threw: " & ex.Message & vbCrLf & "See " & logPath, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' A line break is added before every bytesPerLine-th byte, so the output starts with a
    ''' newline. For example, 20 bytes at 16 per line give one line of 16 hex pairs and one line of
    ''' 4, with a space after each pair.
    ''' </summary>
    Private Function HexDump(bytes As Byte(), Optional bytesPerLine As Integer = 16) As String
        Dim sb As New StringBuilder()
        For i As Integer = 0 To bytes.Length - 1
            If i Mod bytesPerLine = 0 Then sb.AppendLine()
            sb.Append(bytes(i).ToString("X2")).Append(" ")
        Next
        Return sb.ToString()
    End Function

    Private Function NullSafe(ByVal s As String) As String
        Return If(s Is Nothing, "", s)
    End Function

    ''' <summary>
    ''' These delegate signatures must match the exported functions: no arguments for Open and
    ''' Close, and for GetDevices a buffer pointer, a count the API writes back, and a maximum
    ''' count.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_Close_t() As Integer

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_GetDevices_t(devices As IntPtr, ByRef numDevs As UInteger, maxDevs As UInteger) As Integer

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function sdrplay_api_Open_t() As Integer

End Module
