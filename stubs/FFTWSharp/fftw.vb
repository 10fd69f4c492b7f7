' Stand-in for the FFTWSharp wrapper, which NuGet does not serve: only the members that
' SpectralProcessing calls, handed on to Debian's FFTW (libfftw3.so.3).
Imports System.Runtime.InteropServices

Namespace FFTWSharp
    Public Enum fftw_direction
        Forward = -1
    End Enum

    Public Enum fftw_flags As UInteger
        Measure = 0
    End Enum

    ''' <summary>Double-precision FFTW.</summary>
    Public Class fftw
        <DllImport("libfftw3.so.3", EntryPoint:="fftw_plan_dft_1d")>
        Public Shared Function dft_1d(n As Integer, input As IntPtr, output As IntPtr, direction As fftw_direction, flags As fftw_flags) As IntPtr
        End Function

        <DllImport("libfftw3.so.3", EntryPoint:="fftw_execute")>
        Public Shared Sub execute(plan As IntPtr)
        End Sub

        <DllImport("libfftw3.so.3", EntryPoint:="fftw_destroy_plan")>
        Public Shared Sub destroy_plan(plan As IntPtr)
        End Sub
    End Class
End Namespace
