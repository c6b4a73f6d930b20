' Stand-in for FFTWSharp, which NuGet does not serve: the fftw members that SpectralProcessing
' calls, handed on to Debian's FFTW library (libfftw3-double3).
Imports System.Runtime.InteropServices

Namespace FFTWSharp
    Public Enum fftw_direction As Integer
        Forward = -1
        Backward = 1
    End Enum

    Public Enum fftw_flags As UInteger
        Measure = 0UI
        Estimate = 64UI
    End Enum

    ''' <summary>
    ''' Plans work on interleaved complex doubles (re, im) at fixed addresses, as FFTW does.
    ''' </summary>
    Public Class fftw
        <DllImport("libfftw3.so.3", EntryPoint:="fftw_plan_dft_1d", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function dft_1d(n As Integer, input As IntPtr, output As IntPtr, direction As fftw_direction, flags As fftw_flags) As IntPtr
        End Function

        <DllImport("libfftw3.so.3", EntryPoint:="fftw_execute", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub execute(plan As IntPtr)
        End Sub

        <DllImport("libfftw3.so.3", EntryPoint:="fftw_destroy_plan", CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub destroy_plan(plan As IntPtr)
        End Sub
    End Class
End Namespace
