' Reads spectrum files with a fixed binary layout and merges several of them into one writer that
' can then be cropped, averaged and exported. SPSReader's constructor parses the fixed header and
' a length-prefixed text section, leaving the stream at the first spectrum. The spectrum property
' then returns one spectrum per call, in file order. SPSMerge opens each file in turn and copies
' its spectra into a single SPSWriter, taking the start time from the first file and the remaining
' metadata from the last. Its editing methods change the writer's data arrays in place before
' export.
Imports System.IO, System.Text
Namespace RSS
    Public Class SPSReader
        Inherits RSSBase
        Public dateobs, dateend As Date
        Public observatory As String
        Public location As String
        Public latitude, longitude, elevation As Double
        Public timezone As Int16
        Public observer As String
        Public author As String
        Public receivercount As Integer
        Public naxis1 As Integer
        Public naxis2 As Short
        Public freqcent, freqspan As Double
        Private bitmax, bitmin As Int16
        ''' <summary>
        ''' Count of spectra already returned; the spectrum property compares it with naxis1.
        ''' </summary>
        Dim currentspectrum As Integer = 0
        Friend fid As FileStream
        Friend binReader As BinaryReader
        ''' <summary>
        ''' Reads fields in a fixed order, so any change here must match the file layout byte for
        ''' byte. The file stays open until close is called.
        ''' </summary>
        Sub New(filename As String)
            fid = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
            binReader = New BinaryReader(fid)
            With binReader
                Dim idText As String = New String(.ReadChars(10))
                Dim s, s2 As Double
                ' Stored as a day count added to a fixed base date; a fractional day carries the
                ' time of day.
                dateobs = #1/1/1900#.AddDays(.ReadDouble)
                dateend = #1/1/1900#.AddDays(.ReadDouble)
                latitude = .ReadDouble
                longitude = .ReadDouble
                ' Two doubles read only to move past them.
                .ReadDouble()
                .ReadDouble()
                timezone = .ReadInt16
                Dim spareText As String = New String(.ReadChars(10))
                author = New String(.ReadChars(20)).Trim()
                observatory = New String(.ReadChars(20)).Trim()
                location = New String(.ReadChars(40)).Trim()
                naxis1 = .ReadInt16()
                ' Length of the text section that follows. It is checked against the remaining
                ' bytes so that a bad value fails with a clear message before ReadBytes.
                Dim len As Integer = .ReadInt32
                If len < 0 OrElse len > fid.Length - fid.Position Then Throw New InvalidDataException(sprintf("%s - header length (%d) does not fit in the file.", [GetType]().Name, len))
                Dim fmt As String = Encoding.ASCII.GetString(.ReadBytes(len))
                ' Drops four leading and five trailing characters around the key/value words; a
                ' section shorter than nine characters makes Substring throw.
                fmt = fmt.Substring(4, fmt.Length - 9)
                ' ASCII decoding turns any byte above 127 into ?, so splitting on ? also covers
                ' separators stored as 0xFF. Words are then taken by position.
                Dim words() As String = fmt.Split({Chr(&HFF), "?"c})
                ' Each word is a fixed-length key followed by a value. These values replace the
                ' naxis1 read from the binary header and give the frequencies. CDbl parses with the
                ' current culture's decimal separator.
                naxis1 = CInt(words(0).Substring(6))
                s = CDbl(words(1).Substring(4))
                s2 = CDbl(words(2).Substring(3))
                ' Example: a start of 20,000,000 and an end of 30,000,000 give a centre of
                ' 25,000,000 and a span of 10,000,000.
                freqcent = 0.5 * (s + s2)
                freqspan = s2 - s
                naxis2 = CInt(words(3).Substring(5))
                ' A receiver word that holds only its key counts as one receiver.
                If words(5).Length > 4 Then
                    receivercount = CInt(words(5).Substring(4))
                Else
                    receivercount = 1
                End If
                c = CInt(words(6).Substring(8))
                Dim remaining As Long = fid.Length - fid.Position
                ' Checks only that the sample bytes of one spectrum fit in what remains; a naxis1
                ' of zero or less skips that size check.
                If receivercount < 1 OrElse naxis2 < 1 OrElse (naxis1 > 0 AndAlso 2L * receivercount * naxis2 > remaining) Then
                    Throw New InvalidDataException(sprintf("%s - spectrum size (%d x %d) does not fit in the file.", [GetType]().Name, receivercount, naxis2))
                End If
            End With
        End Sub
        ''' <summary>
        ''' Returns the next spectrum and advances the stream, and throws once naxis1 spectra have
        ''' been read. A passed array is filled in place and returned, and its own length sets how
        ''' many values are read.
        ''' </summary>
        Public ReadOnly Property spectrum(Optional data() As Int16 = Nothing) As Int16()
            Get
                If currentspectrum >= naxis1 Then Throw New ArgumentException(sprintf("%s.spectrum - ran out of spectra.", [GetType]().Name))
                Dim r() As Int16
                If data Is Nothing Then ReDim r(receivercount * naxis2 - 1) Else r = data
                For i As Integer = 0 To r.Length - 1
                    r(i) = binReader.ReadInt16()
                Next
                binReader.ReadBytes(2) ' the FE FE trailer that SPSWriter writes after each spectrum
                ' Per-instance static buffer sized on the first call. Reversing its bytes reverses
                ' both the value order and the bytes inside each value: values 0x0102 and 0x0304,
                ' stored as 02 01 04 03, become 03 04 01 02 and read back as 0x0403 and 0x0201.
                Static q() As Byte = New Byte(2 * receivercount * naxis2 - 1) {}
                Buffer.BlockCopy(r, 0, q, 0, 2 * receivercount * naxis2)
                Array.Reverse(q)
                Buffer.BlockCopy(q, 0, r, 0, 2 * receivercount * naxis2)
                currentspectrum += 1
                Return r
            End Get
        End Property
        Sub close()
            fid.Flush()
            fid.Close()
            binReader.Close()
        End Sub
    End Class
    Public Class SPSMerge
        ''' <summary>
        ''' Holds the merged result; it stays Nothing when the dialog is cancelled.
        ''' </summary>
        Dim writer As SPSWriter
        ''' <summary>
        ''' With no names given, the files are chosen in a dialog; a cancelled dialog leaves the merge
        ''' empty.
        ''' </summary>
        Sub New(ParamArray filenames() As String)
            If UBound(filenames) < 0 Then
                Dim n As New OpenFileDialog
                With n
                    .CheckFileExists = True
                    .Filter = "RSS files|*.sps"
                    .Title = "Load configuration"
                    .Multiselect = True
                    If .ShowDialog() <> DialogResult.OK Then Return
                    filenames = .FileNames
                End With
            End If
            Dim currentreader As SPSReader = Nothing
            For Each f As String In filenames
                currentreader = New SPSReader(f)
                With currentreader
                    ' The first file fixes the writer's channel count, c and receiver count. Later
                    ' files only raise its spectrum count, so they have to share the first file's
                    ' layout.
                    If writer Is Nothing Then
                        writer = New SPSWriter(.naxis1, .naxis2, False, .c, .receivercount)
                        writer.dateobs = currentreader.dateobs
                    Else
                        writer.naxis1(0) += .naxis1
                    End If
                    ' Copies spectra until the writer reports full; its capacity was just raised
                    ' by this file's naxis1.
                    Do Until writer.isfull
                        writer.spectrum = .spectrum()
                    Loop
                    currentreader.close()
                End With
            Next
            ' dateobs came from the first file and dateend comes from the last; every other field
            ' here is taken from the last file only.
            With writer
                .dateend = currentreader.dateend
                .author = currentreader.author
                .observer = currentreader.observer
                .circular = True
                .freqcent = currentreader.freqcent
                .freqspan = currentreader.freqspan
                .observatory = currentreader.observatory
                .latitude = currentreader.latitude
                .location = currentreader.location
                .longitude = currentreader.longitude
                .elevation = currentreader.elevation
                .receivercount = currentreader.receivercount
                .timezone = currentreader.timezone
            End With
        End Sub
        ''' <summary>
        ''' The background for each channel is the mean of spectra 0 through limits(1) - limits(2);
        ''' with limits(1) 10 and limits(2) 0, that is 11 spectra and mult 1/11. Each value then has
        ''' its channel's background subtracted and is clamped to 0..32767. Results go straight into
        ''' the writer's arrays, since sp refers to them.
        ''' </summary>
        Sub subtractbackground(limits() As Integer)
            With writer
                Dim sp() As Short
                Dim bg(.naxis2 - 1) As Single
                For i As Integer = 0 To .naxis2 - 1
                    Dim s As Single = 0
                    For j As Integer = 0 To limits(1) - limits(2)
                        s += .data(j)(i)
                    Next
                    bg(i) = s
                Next
                Dim mult As Single = 1 / (limits(1) - limits(2) + 1)
                Dim bg16(.naxis2 - 1) As Short
                For k As Integer = 0 To .naxis2 - 1
                    bg16(k) = CInt(bg(k) * mult)
                Next
                For i As Integer = 0 To .naxis1(0) - 1
                    sp = .data(i)
                    For j As Integer = 0 To .naxis2 - 1
                        sp(j) = CInt(Math.Min(&H8000, Math.Min(Math.Max((sp(j) - bg16(j)), 0), &H7FFF)))
                    Next
                Next
            End With
        End Sub
        ''' <summary>
        ''' Averages each run of decimation adjacent channels into the start of the same array, then
        ''' truncates to the smaller of clip and origlength \ decimation. Example: with 10 channels
        ''' and decimation 4, channels 0-3 and 4-7 are averaged into slots 0 and 1 and 2 channels
        ''' are kept, so channels 8-9 are dropped.
        ''' </summary>
        Sub frequencysegment(Optional decimation As Integer = 1, Optional clip As Integer = 1000000000)
            With writer
                ' Captured once because naxis2 is shortened inside the loop, and every spectrum
                ' must be averaged over its original length.
                Dim origlength As Integer = .naxis2
                For i As Integer = 0 To .naxis1(0) - 1
                    If decimation > 1 Then
                        Dim s() As Short = .data(i)
                        For j As Integer = 0 To origlength - decimation Step decimation
                            Dim sum As Integer = 0
                            For k As Integer = j To j + decimation - 1
                                sum += s(k)
                            Next
                            s(j \ decimation) = CInt(sum / decimation)
                        Next
                    End If
                    Dim newlength As Integer = Math.Min(clip, origlength \ decimation)
                    If newlength < origlength Then
                        .naxis2 = CShort(newlength)
                        ReDim Preserve .data(i)(.naxis2 - 1)
                    End If
                Next
            End With
        End Sub
        ''' <summary>
        ''' Keeps spectra startindex through endindex inclusive, averages each group of decimation
        ''' consecutive spectra into the first of that group, and moves the results to the front.
        ''' Example: 100 spectra with start 20, end 60 and decimation 1 keep 41 spectra, and the
        ''' dates move to 20% and 60% of the original time span.
        ''' </summary>
        Sub timesegment(startindex As Integer, Optional endindex As Integer = 1000000000, Optional decimation As Integer = 1)
            With writer
                Dim span As Long = .dateend.Subtract(.dateobs).Ticks
                ' dateend is computed before dateobs moves, because both offsets are measured from
                ' the original start.
                .dateend = .dateobs.Add(New TimeSpan(span * Math.Min(endindex, .naxis1(0)) \ .naxis1(0)))
                .dateobs = .dateobs.Add(New TimeSpan(span * startindex \ .naxis1(0)))
                Dim ni As Integer = 0
                ' Stopping at naxis1 - decimation keeps each group's last index k inside the
                ' array.
                For j As Integer = startindex To Math.Min(endindex, .naxis1(0) - decimation) Step decimation
                    Dim s() As Short = .data(j)
                    If decimation > 1 Then
                        For i As Integer = 0 To .naxis2 - 1
                            Dim sum As Integer = 0
                            For k As Integer = j To j + decimation - 1
                                sum += .data(k)(i)
                            Next
                            s(i) = CInt(sum / decimation)
                        Next
                    End If
                    ' With startindex 0 or more, ni never passes j, so moving a spectrum forward
                    ' only overwrites slots that have already been read.
                    .data(ni) = s
                    ni += 1
                Next
                If ni < .naxis1(0) Then
                    .naxis1(0) = ni
                    ReDim Preserve .data(.naxis1(0) - 1)
                End If
            End With
        End Sub
        ''' <summary>
        ''' Passes straight through to the writer's export.
        ''' </summary>
        Sub export(ByVal obs As ObservatoryData.observatory, Optional filename As String = Nothing, Optional path As String = Nothing)
            writer.export(obs, filename, path)
        End Sub
    End Class
End Namespace
