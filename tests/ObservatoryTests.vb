Imports System.IO

''' <summary>
''' Each test writes the Obs text as an .obs file and opens it in ObservatoryData with a folder and
''' a file name. It then checks values through the form's boxes, its data record or its helper
''' methods.
''' </summary>
Public Class ObservatoryTests
    <Fact>
    Sub ObservatoryFileSavesAndLoadsBack()
        Dim folder = NewFolder()
        File.WriteAllText(Path.Combine(folder, "a.obs"), Obs)
        Using o As New ObservatoryData(folder, "a.obs")
            Assert.Equal("Tester", o.ObserverBox.Text)
            o.ObserverBox.Text = "Ann"
            o.SIDTransmittersListBox.SelectedIndices.Add(16)
            o.SIDBGBox.Text = "3,5"
            ' A bare file name lands in the folder the form was opened with, and the next form
            ' reads b.obs back from there.
            o.saveconfig("b.obs")
        End Using
        Using o As New ObservatoryData(folder, "b.obs")
            Assert.Equal("Ann", o.data.observer)
            Assert.Equal("Home", o.data.cc)
            Assert.Equal(50.0, o.data.latitude)
            Assert.Equal("NWC, NAA, MSF", o.sidstations())
            Assert.Equal({New Double() {19800, 200}, New Double() {24000, 200}, New Double() {60000, 200}}, o.sidfreqlist())
            ' The background text 3,5 reads back as 3000 and 5000.
            Assert.Equal({3000.0, 5000.0}, o.sidbg())
        End Using
        ' With no transmitter chosen, the span and background still load.
        File.WriteAllText(Path.Combine(folder, "c.obs"), Obs.Replace("8,28", "").Replace(">200<", ">300<").Replace("<sidbg></sidbg>", "<sidbg>1,2</sidbg>"))
        Using o As New ObservatoryData(folder, "c.obs")
            ' With none chosen, sidstations gives Nothing rather than an empty text.
            Assert.Null(o.sidstations())
            Assert.Equal("300", o.SIDSpanBox.Text)
            Assert.Equal({1000.0, 2000.0}, o.sidbg())
        End Using
    End Sub

    <Fact>
    Sub ExitHidesTheFormAndKeepsTheValues()
        Dim folder = NewFolder()
        File.WriteAllText(Path.Combine(folder, "a.obs"), Obs)
        Using o As New ObservatoryData(folder, "a.obs")
            o.Show()
            o.SIDExpandButton.PerformClick()
            Assert.Equal("SID<<", o.SIDExpandButton.Text)
            o.LocationBox.Text = "There"
            ' On exit the unreadable latitude is not taken into data, so the earlier value of 50
            ' stays.
            o.LatitudeBox.Text = "not a number"
            o.ExitToolStripMenuItem1.PerformClick()
            Assert.False(o.Visible)
            Assert.Equal("There", o.data.location)
            Assert.Equal(50.0, o.data.latitude)
            ' A user's close only hides the form; a shutdown closes it.
            Dim closing As New FormClosingEventArgs(CloseReason.UserClosing, False)
            ' The closing handler is called directly with made-up event arguments, so only its
            ' choice of Cancel is tested.
            o.ObservatoryData_FormClosing(o, closing)
            Assert.True(closing.Cancel)
            closing = New FormClosingEventArgs(CloseReason.WindowsShutDown, False)
            o.ObservatoryData_FormClosing(o, closing)
            Assert.False(closing.Cancel)
        End Using
    End Sub
End Class
