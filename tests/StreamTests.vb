Imports System.IO

''' <summary>
''' Stream as a user runs it, on the stand-in receiver's tone at 27.25 MHz (channel 128 of 193),
''' records of 0.05 s: 391 frames of 2^8 at 2 MHz.
''' </summary>
Public Class StreamTests
    Const Frames As Integer = 391

    Public Sub New()
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_TONE_HZ", "27250000")
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_HWVER", Nothing)
    End Sub

    Shared Function Run(form As SDRPlay2RSS, folder As String, ms As Integer, ParamArray tagsAndValues As String()) As String()
        Configure(form, folder, {"streamingrecordtime", "0.05"}.Concat(tagsAndValues).ToArray())
        Using WhenRunning(form, ms, AddressOf form.StreamingButton.PerformClick)
            form.StreamingButton.PerformClick()
        End Using
        Dim files = Directory.GetFiles(folder, "*.*", SearchOption.AllDirectories).Where(Function(f) Not f.EndsWith(".config")).ToArray()
        Array.Sort(files)
        Return files
    End Function

    <Fact>
    Sub StreamWritesOneSpectrumAFrame()
        Using form = OpenMainForm()
            Dim files = Run(form, NewFolder(), 1500, "strdatasinkbox", "0")
            Assert.True(files.Length >= 2)
            Dim reader As New RSS.SPSReader(files(0))
            Assert.Equal(Frames, reader.naxis1)
            Assert.Equal(193, CInt(reader.naxis2))
            For n As Integer = 1 To Frames
                Dim s = reader.spectrum()
                Assert.Equal(128, Array.IndexOf(s, s.Max()))
            Next
            reader.close()
        End Using
    End Sub

    <Fact>
    Sub StreamWritesRawSamples()
        Using form = OpenMainForm()
            Dim files = Run(form, NewFolder(), 1500, "strdatasinkbox", "1")
            Assert.True(files.Length >= 2)
            Dim raw = File.ReadAllBytes(files(0))
            Assert.Equal(Frames * 256 * 4, raw.Length)
            Dim frame(1023) As Byte, power(255) As Double
            Array.Copy(raw, 100 * 1024, frame, 0, 1024)
            Dim spec As New SpectralProcessing(256, 1, 1.0)
            spec.run(frame, power)
            spec.close()
            Assert.Equal(32, Array.IndexOf(power, power.Max()))
        End Using
    End Sub

    ''' <summary>
    ''' One D click raises the tone, which rules the recorded range's mean, by 1 dB in one step:
    ''' nothing is written before it, and it starts one record, half of it before the rise, in
    ''' either sink. The receiver starts at gain reduction 40, so the run begins with no step.
    ''' </summary>
    <Theory>
    <InlineData("0")>
    <InlineData("1")>
    Sub TriggerRecordsOnceWhenTheSignalRises(sink As String)
        Using form = OpenMainForm()
            Dim folder = NewFolder()
            Dim before As Integer = -1
            WhenRunning(form, 800, Sub()
                                       before = Directory.GetFiles(folder, "*.*", SearchOption.AllDirectories).Count(Function(f) Not f.EndsWith(".config"))
                                       form.GainDownButton.PerformClick()
                                   End Sub)
            Dim files = Run(form, folder, 2000, "strdatasinkbox", sink, "gainreduction", "40", "trigthreshold", "0.5")
            Assert.Equal(0, before)
            Assert.Single(files)
            ' The tone's level in dB, frame by frame.
            Dim levels As New List(Of Double)
            If sink = "0" Then
                Dim reader As New RSS.SPSReader(files(0))
                For n As Integer = 1 To reader.naxis1
                    levels.Add(reader.spectrum()(128) / (0.01 * 4095))
                Next
                reader.close()
            Else
                Dim raw = File.ReadAllBytes(files(0))
                Dim frame(1023) As Byte, power(255) As Double
                Dim spec As New SpectralProcessing(256, 1, 1.0)
                For n As Integer = 0 To raw.Length \ 1024 - 1
                    Array.Copy(raw, n * 1024, frame, 0, 1024)
                    spec.run(frame, power)
                    levels.Add(10 * Math.Log10(power(32)))
                Next
                spec.close()
            End If
            Assert.Equal(Frames, levels.Count)
            Assert.InRange(levels.Skip(Frames - 50).Average() - levels.Take(50).Average(), 0.7, 1.3)
        End Using
    End Sub
End Class
