Namespace RSS
Public Class RSSBase
    Public Const majorversion = 2
    Public Const minorversion = 2
    Public Const minorminorversion As Integer = 20
    Public Shared fileformat As String = "yyyyMMddTHHmmss"
    Public c As ColorRes = ColorRes.twelvebit
    Friend Shared ff As Byte = &HFF
    Friend Shared fefe() As Byte = {&HFE, &HFE}
    ''' <summary>
    ''' Fractional days since 1/1/1900; e.g. 36 hours after it gives 1.5. An omitted argument equals
    ''' Date.MinValue and means now.
    ''' </summary>
    Public Shared Function RSSDate(Optional x As Date = Nothing) As Double
        If x = Date.MinValue Then
            Return Now.Subtract(#1/1/1900#).TotalDays
        Else
            Return x.Subtract(#1/1/1900#).TotalDays
        End If
    End Function
    ''' <summary>
    ''' An empty array returns Short.MaxValue, and maximum likewise returns Short.MinValue.
    ''' </summary>
    Public Shared Function minimum(data As Short()) As Short
        Dim min As Short = Short.MaxValue
        For i As Integer = 0 To data.Length - 1
            If data(i) < min Then min = data(i)
        Next
        Return min
    End Function
    Public Shared Function maximum(data As Short()) As Short
        Dim max = Short.MinValue
        For i As Integer = 0 To data.Length - 1
            If data(i) > max Then max = data(i)
        Next
        Return max
    End Function
    ''' <summary>
    ''' Zero gives negative infinity and a negative x gives NaN.
    ''' </summary>
    Public Shared Function dB(ByVal x As Single, Optional ByVal power As Boolean = True) As Single
        If power Then
            Return 10.0 * Math.Log10(x) 'dB value computed as 10 log_10(x) if power, 20 log_10(x) if waveform
        Else
            Return 20.0 * Math.Log10(x)
        End If
    End Function
    ''' <summary>
    ''' Builds path\yyMM\yyMMdd\yyMMddHHmmss plus ext, creating the folders as needed. Two calls
    ''' within the same second yield the same name.
    ''' </summary>
    Public Shared Function datafilename(ByVal path As String, curtime As Date, Optional ext As String = ".sps") As String

        Dim outfilename As String = path
        If String.IsNullOrEmpty(path) Then
            outfilename = curtime.ToString("yyMM")
        Else
            outfilename = My.Computer.FileSystem.CombinePath(outfilename, curtime.ToString("yyMM"))
        End If
        If Not My.Computer.FileSystem.DirectoryExists(outfilename) Then My.Computer.FileSystem.CreateDirectory(outfilename)
        outfilename = My.Computer.FileSystem.CombinePath(outfilename, curtime.ToString("yyMMdd"))
        If Not My.Computer.FileSystem.DirectoryExists(outfilename) Then My.Computer.FileSystem.CreateDirectory(outfilename)
        outfilename = My.Computer.FileSystem.CombinePath(outfilename, curtime.ToString("yyMMddHHmmss") & ext)
        Return outfilename
    End Function
    Public Shared Sub interleave(data() As Double, buffer() As Double)
        ' This subroutine expects buffer at least as long as data.  Writes the two halves of data in interleaved complex form
        Dim n As Integer = data.Length \ 2           ' n will be exactly half the length of data.  Uses regular integer division (but use of \ implies no decimals)
        Dim i As Integer = 0, q As Integer = n, ik As Integer = 0   ' i goes from the beginning to the middle, q goes from the middle to the end
        For j As Integer = 0 To n - 1
            ' e.g. data {1,2,3,4} becomes {1,3,2,4}. With odd length the last element is ignored.
            buffer(ik) = data(i) : i += 1 : ik += 1 : buffer(ik) = data(q) : q += 1 : ik += 1
        Next
    End Sub
End Class
End Namespace
