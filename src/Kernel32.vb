Imports System.Runtime.InteropServices

''' <summary>
''' kernel32 library loading shared by SdrplayApi3Adapter.StopAndCleanup and DebugProbes.TestApi3Probe.
''' </summary>
Public Class Kernel32
    ''' <summary>
    ''' Binds LoadLibraryW with a UTF-16 path. On failure it returns IntPtr.Zero, and SetLastError
    ''' keeps the code for Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="LoadLibraryW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function LoadLibrary(lpFileName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Drops one reference taken by LoadLibrary.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="FreeLibrary", SetLastError:=True)>
    Public Shared Function FreeLibrary(hModule As IntPtr) As Boolean
    End Function
End Class
