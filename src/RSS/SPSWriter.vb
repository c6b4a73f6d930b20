' Collects radio spectra into an in-memory table of Short rows and writes them to a binary file: a
' fixed-layout header, a text metadata block, then one byte-reversed record per spectrum. The
' constructor sizes the table through the naxis1 property and picks the sample range and file
' extension from the word size. The spectrum setters fill rows in turn at currentspectrum, either
' wrapping over the oldest row or refusing once the table is full. export then runs OpenFile,
' WriteHeader, WriteData and close in that order. WriteHeader and WriteData both shrink naxis1 to
' the rows actually filled when the table is not circular.
Namespace RSS
Public Class SPSWriter
  Inherits RSSBase

  Public dateobs As DateTime ' 60s resolution
  Public dateend As DateTime

  Public observatory As String = Nothing
  Public location As String = Nothing
  Public latitude As Double = 0
  Public longitude As Double = 0
  Public elevation As Double = 0
  Public timezone As Short = 0
  Public observer As String = Nothing
  Public author As String = Nothing
  Public receivercount As Integer = 1

  Public naxis2 As Short 'number of spectral channels
  Public freqcent As Double 'center frequency in MHz
  Public freqspan As Double 'total frequency span in Mhz

  Private bitmax As Short
  Private bitmin As Short

  Private ext As String

  Public data As Short()() 'All data in bitmap or data format
  Public circular As Boolean = True 'True oldest spectrum is overwritten with most recent during writing
  ' circular = False: once all spectra have been written, writing is frozen

  Friend fid As IO.FileStream
  Friend binWriter As IO.BinaryWriter

  Public obs As ObservatoryData

  ''' <summary>
  ''' Sets receivercount and circular before allocating rows, because the naxis1 setter reads both:
  ''' each row gets receivercount × channels Shorts. Since naxis2 starts at 0, any positive channel
  ''' count takes the setter's fresh-allocation branch.
  ''' </summary>
  Public Sub New(numberofspectra As Integer, numberofspectralchannels As Integer, circularmode As Boolean, Optional wordsize As ColorRes = ColorRes.twelvebit, Optional ByVal reccount As Integer = 1)
    receivercount = reccount
    c = wordsize
    circular = circularmode
    naxis1(numberofspectralchannels) = numberofspectra
    Select Case c
      Case ColorRes.tenbit
        bitmax = 1023
        bitmin = 0
        ext = ".sps"
      Case ColorRes.twelvebit
        bitmax = 4095
        bitmin = 0
        ext = ".sps"
      Case ColorRes.bipolar
        bitmax = 32767
        bitmin = -32768
        ext = ".dat"
    End Select

  End Sub

  Public Sub OpenFile(Optional filename As String = Nothing, Optional path As String = Nothing)
    Dim loadname As String
    If String.IsNullOrEmpty(filename) Then
      filename = standardfilename()
    End If
    If String.IsNullOrEmpty(path) Then
      loadname = filename
    Else
      loadname = My.Computer.FileSystem.CombinePath(path, filename)
    End If
    ' FileMode.Create overwrites an existing file of the same name.
    fid = New IO.FileStream(loadname, IO.FileMode.Create)
    binWriter = New IO.BinaryWriter(fid)
  End Sub

  Public Shadows Function standardfilename() As Object
    Return DateTime.UtcNow.ToString(fileformat) & ext
  End Function

  Public Shadows Function standardfilename(t As DateTime, Optional path As String = Nothing) As Object
    Dim name As String
    name = t.ToString(fileformat) & ext
    If Not String.IsNullOrEmpty(path) Then
      name = My.Computer.FileSystem.CombinePath(path, name)
    End If
    Return name
  End Function

  Public Sub WriteHeader(obs As ObservatoryData.observatory)
    If Not IsNothing(obs) Then
      Me.observatory = obs.cc
      Me.observer = obs.observer
      Me.author = obs.observer
      Me.timezone = obs.timezone
      Me.latitude = obs.latitude
      Me.longitude = obs.longitude
      Me.location = obs.location
    End If

    ' In non-circular mode, cutting naxis1 to the rows written makes the SWEEPS count and
    ' WriteData agree with the actual data.
    If Not circular AndAlso Not isfull Then
      naxis1 = currentspectrum
    End If
    binWriter.Write(sprintf("%05d%02d%03d", majorversion, minorversion, minorminorversion).ToCharArray)

    binWriter.Write(RSSDate(dateobs))
    binWriter.Write(RSSDate(dateend))
    binWriter.Write(latitude)
    binWriter.Write(longitude)
    binWriter.Write(0.0) 'elevation
    binWriter.Write(0.0) 'speed of observatory
    binWriter.Write(timezone)
    binWriter.Write("0000000000".ToCharArray) 'padding
    ' PadRight only pads, so a longer string is written in full and shifts every later header
    ' field.
    binWriter.Write(author.PadRight(20).ToCharArray)
    binWriter.Write(observatory.PadRight(20).ToCharArray)
    binWriter.Write(location.PadRight(40).ToCharArray)
    binWriter.Write(naxis2)

    Dim l(7) As String
    l(0) = sprintf("*[[*SWEEPS%d", naxis1)
    ' CInt rounds to nearest even, so freqcent 45 with freqspan 80 gives LOWF5 and HIF85.
    l(1) = sprintf("LOWF%d", CInt(freqcent - freqspan / 2))
    l(2) = sprintf("HIF%d", CInt(freqcent + freqspan / 2))
    l(3) = sprintf("STEPS%d", naxis2)
    l(4) = "DUALSPECFILE" & (receivercount <> 1).ToString
    l(5) = sprintf("RCVR%d", receivercount)
    l(6) = sprintf("COLORRES%d", c)
    l(7) = sprintf("*]]*")
    Dim l2 As Integer = 0
    For i As Integer = 0 To l.Length - 1
      l2 += l(i).Length
    Next
    ' Adds 8 for the separator written after each of the eight entries.
    binWriter.Write(l2 + 8)
    For i As Integer = 0 To l.Length - 1
      binWriter.Write(l(i).ToCharArray)
      binWriter.Write(ff)
    Next
  End Sub

  Public Sub WriteData()
    Dim spectrumlength As Integer
    ' A Static local here lives per instance and is sized on the first call only, so later changes
    ' to naxis2 or receivercount do not resize it.
    Static bytebuffer(2 * receivercount * naxis2 - 1) As Byte
    If Not circular AndAlso currentspectrum < data.Length Then
      naxis1 = currentspectrum
    End If
    spectrumlength = 2 * receivercount * naxis2
    ' Starts at currentspectrum so circular output runs oldest to newest: with naxis1 = 4 and
    ' currentspectrum = 2, rows 2, 3, 0, 1 are written. After the non-circular trim, i Mod naxis1
    ' gives rows 0 up to naxis1 - 1. If nothing was written, naxis1 becomes 0 and the loop does
    ' not run.
    For i As Integer = currentspectrum To currentspectrum + naxis1 - 1
      Buffer.BlockCopy(data(i Mod naxis1), 0, bytebuffer, 0, spectrumlength)
      ' Reversing the whole span swaps the bytes of every sample and also puts the channels in
      ' reverse order.
      Array.Reverse(bytebuffer, 0, spectrumlength)
      binWriter.Write(bytebuffer, 0, spectrumlength)
      binWriter.Write(fefe)
    Next
  End Sub

  Public Sub close()
    If Not fid Is Nothing Then
      fid.Flush()
      fid.Close()
      fid = Nothing
    End If
    If Not binWriter Is Nothing Then
      binWriter.Close()
      binWriter = Nothing
    End If
  End Sub

  ''' <summary>
  ''' The Finally closes the file even when writing the header or the data throws.
  ''' </summary>
  Public Overloads Sub export(obs As ObservatoryData.observatory, Optional filename As String = Nothing, Optional ByVal path As String = Nothing)
    OpenFile(filename, path)
    Try
      WriteHeader(obs)
      WriteData()
    Finally
      close()
    End Try
  End Sub


  Public Shadows Function minimum() As Short
    ' Starts from the Short extremes, so an empty table returns 32767 here and -32768 from
    ' maximum.
    Dim m As Short = 32767
    Dim m2 As Short
    For i As Integer = 0 To data.Length - 1
      m2 = RSSBase.minimum(data(i))
      If m2 < m Then m = m2
    Next
    Return m
  End Function
  Public Shadows Function maximum() As Short
    Dim m As Short = -32768
    Dim m2 As Short
    For i As Integer = 0 To data.Length - 1
      m2 = RSSBase.maximum(data(i))
      If m2 > m Then m = m2
    Next
    Return m
  End Function

  Public WriteOnly Property spectrum As Short()
    Set(value As Short())
      If circular = False AndAlso currentspectrum >= naxis1 Then
        Throw New System.ApplicationException(sprintf("%s.spectrum - too many spectra written: %d (max %d).", [GetType].Name, currentspectrum + 1, naxis1))
      End If
      ' Copies value.Length samples, so the array must not be longer than a row, which holds
      ' receivercount × naxis2 samples.
      Array.Copy(value, data(currentspectrum), value.Length)
      currentspectrum += 1
      If circular Then currentspectrum = currentspectrum Mod naxis1
    End Set
  End Property


  Public WriteOnly Property spectrum(offset As Single, scale As Single) As Single()

    Set(value As Single())
      If circular = False AndAlso currentspectrum >= naxis1 Then
        Throw New System.ApplicationException(sprintf("%s.spectrum - too many spectra written: %d (max %d).", [GetType].Name, currentspectrum + 1, naxis1))
      End If
      Dim row As Short() = data(currentspectrum)
      ' CInt keeps the span from overflowing Short: for bipolar, 32767 - (-32768) = 65535. With
      ' twelvebit, scale 1 and offset 0, an input of 0.5 gives 2047.5, which is clamped to the
      ' range and rounds to 2048 when stored.
      Dim r As Single = scale * (CInt(bitmax) - bitmin)
      Dim rmin As Single = bitmin
      Dim rmax As Single = bitmax
      For i As Integer = 0 To value.Length - 1
        row(i) = Math.Min(Math.Max(rmin, r * (value(i) + offset)), rmax)
      Next
      currentspectrum += 1
      If circular Then currentspectrum = currentspectrum Mod naxis1
    End Set
  End Property

  Public WriteOnly Property spectrum(offset As Double, scale As Double) As Double()
    Set(value As Double())
      ' The interleave buffer is kept between calls and reallocated only when the input length
      ' changes.
      Static interleaved As Double()
      Dim row As Short()
      If circular = False AndAlso currentspectrum >= naxis1 Then
        Throw New System.ApplicationException(sprintf("%s.spectrum - too many spectra written: %d (max %d).", [GetType].Name, currentspectrum + 1, naxis1))
      End If
      If receivercount > 1 Then
        If interleaved Is Nothing OrElse interleaved.Length <> value.Length Then
          ReDim interleaved(0 To value.Length - 1)
        End If
        interleave(value, interleaved)
        value = interleaved
      End If
      row = data(currentspectrum)
      Dim r As Double = scale * (CInt(bitmax) - bitmin)
      Dim rmin As Double = bitmin
      Dim rmax As Double = bitmax
      For i As Integer = 0 To value.Length - 1
        row(i) = Math.Min(Math.Max(rmin, r * (value(i) + offset)), rmax)
      Next
      currentspectrum += 1
      If circular Then currentspectrum = currentspectrum Mod naxis1
    End Set
  End Property

  Public ReadOnly Property isfull As Boolean
    Get
      ' Never true in circular mode, which never stops accepting spectra.
      Return circular = False AndAlso currentspectrum = naxis1
    End Get
  End Property

  Private naxis1var As Integer
  Public Property naxis1(Optional newnaxis2 As Integer = 0) As Integer
    Get
      Return naxis1var
    End Get
    Set(value As Integer)
      ' A new channel count discards all rows and allocates fresh ones. Otherwise existing rows
      ' are kept and only the added indices get new rows.
      If newnaxis2 > 0 AndAlso naxis2 <> newnaxis2 Then
        ReDim data(0 To value - 1)
        naxis2 = newnaxis2
        For i As Integer = 0 To value - 1
          ReDim data(i)(0 To receivercount * naxis2 - 1)
        Next
      Else
        ReDim Preserve data(0 To value - 1)
        ' Reads naxis1 before naxis1var is updated, so the loop starts at the old count. It does
        ' not run when shrinking.
        For i As Integer = naxis1 To value - 1
          ReDim data(i)(0 To receivercount * naxis2 - 1)
        Next
      End If
      naxis1var = value
      ' Keeps the write index inside the table after a circular resize.
      If circular AndAlso currentspectrum >= naxis1 Then currentspectrum = 0
    End Set
  End Property

  ''' <summary>
  ''' Index of the row the next spectrum fills. In circular mode it is also the oldest row, which
  ''' WriteData writes first.
  ''' </summary>
  Private currentspectrum As Integer = 0


End Class
End Namespace
