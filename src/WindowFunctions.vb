' Builds N window weights from the chosen type's cosine coefficients, scaled by 1.8165, once in
' the constructor and keeps them as Double and Single copies. The * operators then scale a
' caller's array element by element, and mult2 scales element pairs. Each weighting call changes
' the passed array in place, reads only its first N (or 2N) entries and needs the array to be at
' least that long.
Imports System.Math

Public Class WindowFunctions
    Private N As Integer
    Private ws() As Single = Nothing
    Private wd() As Double = Nothing

    Public Enum wfType
        Hanning
        Hamming
        Blackman
        Nuttall
        BlackmanNuttall
        BlackmanHarris
        FlatTop
    End Enum

    Sub New(ByVal Nval As Integer, ByVal t As WindowFunctions.wfType)
        N = Nval
        Dim w() As Double = Nothing
        Select Case t
            Case WindowFunctions.wfType.Hanning
                w = {0.5, 0.5}
            Case WindowFunctions.wfType.Hamming
                w = {0.54, 0.46}
            Case WindowFunctions.wfType.Blackman
                w = {0.4265907136715391, 0.4965606190885641, 0.07684866723989682}
            Case WindowFunctions.wfType.Nuttall
                w = {0.355768, 0.487396, 0.144232, 0.012604}
            Case WindowFunctions.wfType.BlackmanNuttall
                w = {0.3635819, 0.4891775, 0.1365995, 0.0106411}
            Case WindowFunctions.wfType.BlackmanHarris
                w = {0.35875, 0.48829, 0.14128, 0.01168}
            Case WindowFunctions.wfType.FlatTop
                w = {0.21557895, 0.41663158, 0.277263158, 0.083578947, 0.006947368}
        End Select
        ReDim wd(0 To N - 1)
        ReDim ws(0 To N - 1)
        For j As Integer = 0 To N - 1
            Dim t1 As Double = 0
            For k As Integer = 0 To w.Length - 1
                ' Centred on N \ 2, so every coefficient above is positive: for Hanning with N = 8,
                ' j = 4 gives 1.8165 and j = 0 gives 0.
                t1 += 1.8165 * w(k) * Cos(2 * PI * k * (j - N \ 2) / N)
            Next
            ' The Single copy holds the same weight rounded, so the Single overloads need no
            ' conversion on each call.
            wd(j) = t1
            ws(j) = t1
        Next
    End Sub

    ''' <summary>
    ''' Returns the same array it was given after scaling it, so x * y also alters y.
    ''' </summary>
    Public Shared Operator *(ByVal x As WindowFunctions, ByVal y() As Double) As Double()
        Dim k As Integer
        For k = 0 To x.N - 1
            y(k) *= x.wd(k)
        Next
        Return y
    End Operator

    Public Shared Operator *(ByVal x As WindowFunctions, ByVal y() As Single) As Single()
        Dim k As Integer
        For k = 0 To x.N - 1
            y(k) *= x.ws(k)
        Next
        Return y
    End Operator

    ''' <summary>
    ''' Weight j scales both y(2j) and y(2j+1), since k Or 1 adds one to the even k, so y needs at
    ''' least 2N entries; for N = 4, y(6) and y(7) take weight 3.
    ''' </summary>
    Sub mult2(ByVal y() As Double)
        Dim j, k As Integer
        For j = 0 To N - 1
            k = j << 1
            y(k) *= wd(j)
            k = k Or 1
            y(k) *= wd(j)
        Next
    End Sub

    Sub mult2(ByVal y() As Single)
        Dim j, k As Integer
        For j = 0 To N - 1
            k = j << 1
            y(k) *= ws(j)
            k = k Or 1
            y(k) *= ws(j)
        Next
    End Sub
End Class
