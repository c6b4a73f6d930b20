Imports System.IO
Imports RSS = SDRPlay2RSS.RSS

''' <summary>
''' RSS.SPSReader and RSS.SPSMerge on files that RSS.SPSWriter writes.
''' </summary>
Public Class SpsTests
    ''' <summary>
    ''' Shared metadata that every export writes. The reader returns its cc value as observatory.
    ''' </summary>
    Shared ReadOnly Observatory As New ObservatoryData.observatory With {.observer = "Tester", .cc = "Home", .location = "Here", .latitude = 50, .longitude = 10}
    ''' <summary>
    ''' The common first observation time for all files.
    ''' </summary>
    Shared ReadOnly Start As New Date(2026, 12, 15, 12, 0, 0)

    ''' <summary>Writes spectra, each a row of channel values, from start for one minute a spectrum.</summary>
    Shared Function WriteFile(folder As String, name As String, first As Date, ParamArray spectra As Short()()) As String
        ' The writer is sized up front for the number of spectra and the channels in each.
        Dim w As New RSS.SPSWriter(spectra.Length, spectra(0).Length, False)
        w.freqcent = 27000000 : w.freqspan = 1000000
        ' dateend lies one minute per spectrum after dateobs, so three spectra end three minutes
        ' after the first.
        w.dateobs = first : w.dateend = first.AddMinutes(spectra.Length)
        For Each s In spectra
            ' Each assignment hands the writer the next spectrum in order.
            w.spectrum = s
        Next
        w.export(Observatory, name, folder)
        Return Path.Combine(folder, name)
    End Function

    Shared Function ReadFile(file As String) As RSS.SPSReader
        Return New RSS.SPSReader(file)
    End Function

    Shared Function ReadAll(reader As RSS.SPSReader) As List(Of Short())
        Dim all As New List(Of Short())
        ' naxis1 counts spectra and naxis2 counts channels. The reader is closed once all spectra
        ' are read.
        For i As Integer = 1 To reader.naxis1
            all.Add(reader.spectrum())
        Next
        reader.close()
        Return all
    End Function

    Shared Sub AssertSpectra(expected As Short()(), actual As List(Of Short()))
        Assert.Equal(expected.Length, actual.Count)
        For i As Integer = 0 To expected.Length - 1
            Assert.Equal(expected(i), actual(i))
        Next
    End Sub

    <Fact>
    Sub ReadsBackSpectrumForSpectrumWithItsDates()
        Dim spectra = {New Short() {1, 2, 3, 4}, New Short() {5, 6, 7, 8}, New Short() {9, 10, 11, 12}}
        Dim reader = ReadFile(WriteFile(NewFolder(), "a.sps", Start, spectra))
        Assert.Equal(4, CInt(reader.naxis2))
        Assert.Equal(27000000.0, reader.freqcent)
        Assert.Equal(1000000.0, reader.freqspan)
        Assert.Equal("Home", reader.observatory)
        ' Dates are compared within one second rather than exactly.
        Assert.InRange(Math.Abs(reader.dateobs.Subtract(Start).TotalSeconds), 0, 1)
        Assert.InRange(Math.Abs(reader.dateend.Subtract(Start.AddMinutes(3)).TotalSeconds), 0, 1)
        AssertSpectra(spectra, ReadAll(reader))
        ' The standard name is the date written as year, month, day, T, hour, minute and second,
        ' followed by .sps.
        Assert.Equal("20261215T120000.sps", New RSS.SPSWriter(1, 4, False).standardfilename(Start))
    End Sub

    <Fact>
    Sub MergeExportsBothFilesInOrder()
        Dim folder = NewFolder()
        Dim a = WriteFile(folder, "a.sps", Start, {1, 2, 3, 4}, {5, 6, 7, 8})
        Dim b = WriteFile(folder, "b.sps", Start.AddMinutes(2), {9, 10, 11, 12})
        ' File a covers minutes 0 to 2 and b starts at minute 2. The merge therefore runs from
        ' Start to three minutes later, with the spectra of a followed by those of b.
        Dim merge As New RSS.SPSMerge(a, b)
        merge.export(Observatory, "m.sps", folder)
        Dim reader = ReadFile(Path.Combine(folder, "m.sps"))
        Assert.InRange(Math.Abs(reader.dateobs.Subtract(Start).TotalSeconds), 0, 1)
        Assert.InRange(Math.Abs(reader.dateend.Subtract(Start.AddMinutes(3)).TotalSeconds), 0, 1)
        AssertSpectra({New Short() {1, 2, 3, 4}, New Short() {5, 6, 7, 8}, New Short() {9, 10, 11, 12}}, ReadAll(reader))
    End Sub

    <Fact>
    Sub MergeWithTheFileDialogCancelledIsEmpty()
        ' The parameterless SPSMerge shows a modal file dialog. The timer closes any modal form
        ' after 200 ms, acting as a cancel.
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                       If f.Modal Then f.Close()
                                   Next
                               End Sub
            t.Start()
            Dim merge As New RSS.SPSMerge()
            ' With the dialog cancelled, no writer is made.
            Assert.Null(GetPrivate(merge, "writer"))
        End Using
    End Sub

    <Fact>
    Sub SubtractBackgroundRemovesTheMeanOfTheFirstSpectra()
        Dim folder = NewFolder()
        Dim merge As New RSS.SPSMerge(WriteFile(folder, "a.sps", Start, {10, 20, 30, 40}, {20, 30, 40, 50}, {35, 15, 60, 40}))
        ' limits 1 and 0 average spectra 0 and 1: 15, 25, 35, 45. Below zero clamps to 0.
        merge.subtractbackground({0, 1, 0})
        ' Spectrum 2 minus the background gives 20, -10, 25 and -5, which are kept as 20, 0, 25
        ' and 0.
        merge.export(Observatory, "m.sps", folder)
        AssertSpectra({New Short() {0, 0, 0, 0}, New Short() {5, 5, 5, 5}, New Short() {20, 0, 25, 0}}, ReadAll(ReadFile(Path.Combine(folder, "m.sps"))))
    End Sub

    <Fact>
    Sub FrequencySegmentAveragesAndClipsChannels()
        Dim folder = NewFolder()
        Dim merge As New RSS.SPSMerge(WriteFile(folder, "a.sps", Start, {10, 20, 30, 40, 50, 61, 70}, {1, 3, 5, 7, 9, 11, 13}))
        ' With arguments 2 and 2, the seven channels become two: 10 and 20 give 15, 30 and 40 give
        ' 35, and 50, 61 and 70 are left out. The second spectrum gives 2 and 6.
        merge.frequencysegment(2, 2)
        merge.export(Observatory, "m.sps", folder)
        Dim reader = ReadFile(Path.Combine(folder, "m.sps"))
        ' naxis2 falls to the two kept channels.
        Assert.Equal(2, CInt(reader.naxis2))
        AssertSpectra({New Short() {15, 35}, New Short() {2, 6}}, ReadAll(reader))
    End Sub

    <Fact>
    Sub TimeSegmentCutsSpectraAndDates()
        Dim folder = NewFolder()
        Dim merge As New RSS.SPSMerge(WriteFile(folder, "a.sps", Start, {1, 1}, {2, 2}, {3, 5}, {5, 7}, {9, 9}, {11, 11}))
        ' Spectra 1 to 4 in pairs; the six spectra span six minutes.
        merge.timesegment(1, 4, 2)
        merge.export(Observatory, "m.sps", folder)
        Dim reader = ReadFile(Path.Combine(folder, "m.sps"))
        ' The cut starts at spectrum 1, one minute after Start, and ends four minutes after Start.
        Assert.InRange(Math.Abs(reader.dateobs.Subtract(Start.AddMinutes(1)).TotalSeconds), 0, 1)
        Assert.InRange(Math.Abs(reader.dateend.Subtract(Start.AddMinutes(4)).TotalSeconds), 0, 1)
        ' Spectra 1 and 2 average to 2.5 and 3.5, kept as 2 and 4 with halves going to the even
        ' number. Spectra 3 and 4 average to 7 and 8.
        AssertSpectra({New Short() {2, 4}, New Short() {7, 8}}, ReadAll(reader))
    End Sub
End Class
