''' <summary>
''' Precomputes a cosine-sum window of N weights from one of seven coefficient sets, then scales
''' sample arrays by it. The constructor fills matching Double and Single tables, so the operators
''' and mult2 overloads need no other setup. Each of them changes its argument in place: the
''' operators apply one weight per element, mult2 one weight per interleaved pair.
''' </summary>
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

    Public Sub New(Nval As Integer, t As wfType)
        N = Nval
        Dim a As Double() = Nothing
        Select Case t
            Case wfType.Hanning
                a = {0.5, 0.5}
            Case wfType.Hamming
                a = {0.54, 0.46}
            Case wfType.Blackman
                a = {0.4265907136715391, 0.4965606190885641, 0.07684866723989682}
            Case wfType.Nuttall
                a = {0.355768, 0.487396, 0.144232, 0.012604}
            Case wfType.BlackmanNuttall
                a = {0.3635819, 0.4891775, 0.1365995, 0.0106411}
            Case wfType.BlackmanHarris
                a = {0.35875, 0.48829, 0.14128, 0.01168}
            Case wfType.FlatTop
                a = {0.21557895, 0.41663158, 0.277263158, 0.083578947, 0.006947368}
        End Select
        ReDim wd(N - 1)
        ReDim ws(N - 1)
        For i = 0 To N - 1
            Dim w As Double = 0.0
            For j = 0 To a.Length - 1
                ' Offsetting i by N\2 puts the peak at the centre; for Hanning with N=4, i=2 gives
                ' 1.73*(0.5+0.5)=1.73 and i=0 gives 1.73*(0.5-0.5)=0.
                w += 1.73 * a(j) * Math.Cos(2.0 * Math.PI * j * (i - (N \ 2)) / N)
            Next
            wd(i) = w
            ws(i) = CSng(w)
        Next
    End Sub

    Public Shared Operator *(x As WindowFunctions, y As Double()) As Double()
        ' Scales y in place and returns that same array, so y needs at least N elements.
        For i = 0 To x.N - 1
            y(i) *= x.wd(i)
        Next
        Return y
    End Operator

    Public Shared Operator *(x As WindowFunctions, y As Single()) As Single()
        For i = 0 To x.N - 1
            y(i) *= x.ws(i)
        Next
        Return y
    End Operator

    Public Sub mult2(y As Double())
        For i = 0 To N - 1
            ' Elements 2i and 2i+1 share weight i, so y needs at least 2N elements.
            Dim p = 2 * i
            y(p) *= wd(i)
            y(p + 1) *= wd(i)
        Next
    End Sub

    Public Sub mult2(y As Single())
        For i = 0 To N - 1
            Dim p = 2 * i
            y(p) *= ws(i)
            y(p + 1) *= ws(i)
        Next
    End Sub

End Class
