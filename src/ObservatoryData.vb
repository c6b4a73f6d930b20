''' <summary>
''' A Windows form for editing observatory details and a selection of SID transmitters, which loads
''' and saves them as tag-delimited ASCII .obs files and copies the text boxes into the public data
''' structure. Loading fills the boxes from a file and then calls ds, so data matches what was
''' loaded. Hiding or closing the form also runs ds. A user close is cancelled, so the form is only
''' hidden, and it autosaves to ObservatoryLast.obs under path. The fields path and filelast are
''' shared by load and save, which both build the full file name from them.
''' </summary>
Public Class ObservatoryData
    ''' <summary>
    ''' Holds only the short name of the last file loaded or saved, with no folder; Save passes it
    ''' back to saveconfig, which joins it to path.
    ''' </summary>
    Dim filelast As String
    Public data As observatory
    Public path As String
    Structure observatory
        Public observer As String
        Public cc As String
        Public location As String
        Public latitude As Double
        Public longitude As Double
        Public timezone As Integer
        Public email As String
    End Structure

    ''' <summary>
    ''' Parallel to SIDfreqs, and both hold 38 entries: a station's list box index is also its index
    ''' into SIDfreqs, and .obs files store these indices, so reordering or inserting entries
    ''' changes what existing files select.
    ''' </summary>
    Dim SIDtransmitters() As String = {"VTXI", "JXN", "VTX2", "SAQ", "RDL", "VTX3", "VTX4", "GBZ", "NWC", "ICV", "FTA", "NPM", "HWU", "GQD", "NDT", "DHO38", "NAA", "NLK", "unid25", "NML", "TBB", "NRK/TFK", "JJY(-40)", "SRC", "NAU", "NSY", "SXA", "GYW1", "MSF", "WWVB", "JJY(-60)", "FUG", "FUE", "BPC", "CFH", "DCF77", "CYN2", "Sun (20.4 MHz)"}
    Dim SIDfreqs() As Double = {16300, 16400, 17000, 17200, 18100, 18200, 19200, 19580, 19800, 20270, 16800, 21400, 15100, 22100, 22200, 23400, 24000, 24800, 25000, 25200, 26700, 37500, 40000,
            40400, 40800, 45900, 49000, 51950, 60000, 60000, 60000, 62600, 65800, 68500, 73600, 77500, 81000, 20400000}

    ''' <summary>
    ''' When p is given, fn is looked up inside p; any failure in loadconfig is swallowed so the
    ''' form still opens with empty boxes.
    ''' </summary>
    Public Sub New(Optional p As String = Nothing, Optional fn As String = "ObservatoryLast.obs")

        ' This call is required by the designer.
        InitializeComponent()
        DarkTheme.Apply(Me)
        ' Add any initialization after the InitializeComponent() call.
        SIDTransmittersListBox.Items.AddRange(SIDtransmitters)
        If Not String.IsNullOrEmpty(fn) Then filelast = fn
        If Not String.IsNullOrEmpty(p) Then
            path = p
            fn = My.Computer.FileSystem.CombinePath(path, filelast)
        End If
        Try
            loadconfig(fn)
        Catch
        End Try
    End Sub
    Public Sub loadconfig(Optional ByVal filename As String = Nothing)
        ' With no name, or a name that does not exist, the user picks a file; cancelling returns
        ' with the boxes and data unchanged.
        If String.IsNullOrEmpty(filename) OrElse Not My.Computer.FileSystem.FileExists(filename) Then
            Dim openFileDialog1 As New OpenFileDialog()
            openFileDialog1.CheckFileExists = True
            openFileDialog1.Filter = "Config files|*.obs"
            openFileDialog1.Title = "Observatory data"
            openFileDialog1.InitialDirectory = path
            openFileDialog1.RestoreDirectory = True
            If openFileDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
            Dim fileinf As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(openFileDialog1.FileName)
            filename = fileinf.FullName
            path = fileinf.DirectoryName
        End If
        If Not String.IsNullOrEmpty(filename) AndAlso My.Computer.FileSystem.FileExists(filename) Then
            ' Only the short name is kept, and the file actually read is that name joined to path
            ' when path is set.
            filelast = My.Computer.FileSystem.GetName(filename)
            If Not String.IsNullOrEmpty(path) Then
                filename = My.Computer.FileSystem.CombinePath(path, filelast)
            Else
                filename = filelast
            End If
            Dim s As String = My.Computer.FileSystem.ReadAllText(filename, System.Text.Encoding.ASCII)
            ' Each tag is read in its own Try, so a missing or bad tag leaves only that box
            ' unchanged and the rest still load.
            Try
                ObserverBox.Text = XMLTag(s, "observer", False)
            Catch
            End Try
            Try
                ObservatoryBox.Text = XMLTag(s, "observatory", False)
            Catch
            End Try
            Try
                LocationBox.Text = XMLTag(s, "location", False)
            Catch
            End Try
            Try
                LatitudeBox.Text = XMLTag(s, "latitude", False)
            Catch
            End Try
            Try
                LongitudeBox.Text = XMLTag(s, "longitude", False)
            Catch
            End Try
            Try
                TimeZoneBox.Text = XMLTag(s, "timezone", False)
            Catch
            End Try
            Try
                EmailTextBox.Text = XMLTag(s, "email", False)
            Catch
            End Try
            ' The sidtransmitters tag holds comma-separated list indices; for example "0,7,28"
            ' selects VTXI, GBZ and MSF. A bad index ends this Try, which also skips sidspan and
            ' sidbg.
            Try
                SIDTransmittersListBox.SelectedIndices.Clear()
                Dim tmp As String() = XMLTag(s, "sidtransmitters", False).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each i As String In tmp
                    SIDTransmittersListBox.SelectedIndices.Add(CInt(i))
                Next
                SIDSpanBox.Text = XMLTag(s, "sidspan", True)
                SIDBGBox.Text = XMLTag(s, "sidbg", True)
            Catch
            End Try
            ' Copies the newly loaded boxes into data, then shows the file in the title.
            ds()
            Me.Text = sprintf("%s - %s", Me.Name, filename)
        End If
    End Sub
    Public Sub saveconfig(Optional ByVal filename As String = Nothing)
        ' Only the chosen file's short name and folder are kept, and the folder becomes the new
        ' path.
        If String.IsNullOrEmpty(filename) Then
            Dim saveFileDialog1 As New SaveFileDialog()
            saveFileDialog1.CheckFileExists = True
            saveFileDialog1.Filter = "observatory files|*.obs"
            saveFileDialog1.Title = "Save observatory"
            saveFileDialog1.CheckFileExists = False
            saveFileDialog1.AddExtension = True
            saveFileDialog1.InitialDirectory = path
            If saveFileDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
            Dim fileinf As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(saveFileDialog1.FileName)
            filename = fileinf.Name
            path = fileinf.DirectoryName
        End If
        If Not String.IsNullOrEmpty(filename) Then
            Dim s As String = ""
            s += XMLEnclose(ObserverBox.Text, "observer") + vbCrLf
            s += XMLEnclose(ObservatoryBox.Text, "observatory") + vbCrLf
            s += XMLEnclose(LocationBox.Text, "location") + vbCrLf
            s += XMLEnclose(LatitudeBox.Text, "latitude") + vbCrLf
            s += XMLEnclose(LongitudeBox.Text, "longitude") + vbCrLf
            s += XMLEnclose(TimeZoneBox.Text, "timezone") + vbCrLf
            s += XMLEnclose(EmailTextBox.Text, "email") + vbCrLf
            'nariadowytu config failo pavadinimas skiriasi nuo priimamo ir reikia perkonstruoti faila
            filelast = My.Computer.FileSystem.GetName(filename) 'susikonstruojam nauja trumpa pavadinima
            If Not String.IsNullOrEmpty(path) Then 'suprantam, kad reikia patikslinti vardą
                filename = My.Computer.FileSystem.CombinePath(path, filelast) 'sudarom pilną failo pavadinimą su keliu ir vardu
            Else
                filename = filelast
            End If
            ' Joins the selected indices with commas in selection order, or leaves the value empty
            ' when none are selected, matching the format loadconfig parses.
            Dim sids As ListBox.SelectedIndexCollection = SIDTransmittersListBox.SelectedIndices
            Dim chain As String
            If sids.Count > 0 Then
                chain = sids(0).ToString
                For i As Integer = 1 To sids.Count - 1
                    chain += "," & sids(i).ToString
                Next
            Else
                chain = ""
            End If
            s += XMLEnclose(chain, "sidtransmitters") + vbCrLf
            s += XMLEnclose(SIDSpanBox.Text, "sidspan") + vbCrLf
            s += XMLEnclose(SIDBGBox.Text, "sidbg") + vbCrLf

            ' A failed write only shows a message; the title is updated in either case.
            Try
                My.Computer.FileSystem.WriteAllText(filename, s, False, System.Text.Encoding.ASCII)
            Catch
                MsgBox("Error saving observatory data." + vbCrLf + filename)
            Finally
                Me.Text = sprintf("%s - %s", Me.Name, filename)
            End Try
        End If
    End Sub
    Private Sub LoadToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoadToolStripMenuItem.Click
        loadconfig()
    End Sub

    Private Sub SaveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click
        ' Reuses the last short name under path; if filelast is empty, saveconfig opens the dialog
        ' as Save As does.
        saveconfig(filelast)
    End Sub

    Private Sub SaveAsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveAsToolStripMenuItem.Click
        saveconfig()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Passing Nothing for e means nothing is cancelled; the form hides, updates data and
        ' autosaves.
        ObservatoryData_FormClosing(Nothing, Nothing)
    End Sub

    Private Sub ExitToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem1.Click
        ' This only hides the form; the VisibleChanged handler runs ds again, and nothing is saved
        ' here.
        ds() 'update the structure
        Me.Visible = False 'hide the window
    End Sub
    Public Sub ds()
        ' Each field is converted separately, so a box that fails to parse keeps the previous
        ' value; for example, a latitude of "abc" leaves data.latitude as it was.
        With data
            Try : .latitude = CDbl(LatitudeBox.Text) : Catch : End Try
            Try : .longitude = CDbl(LongitudeBox.Text) : Catch : End Try
            Try : .timezone = CInt(TimeZoneBox.Text) : Catch : End Try
            Try : .observer = ObserverBox.Text : Catch : End Try
            Try : .cc = ObservatoryBox.Text : Catch : End Try
            Try : .location = LocationBox.Text : Catch : End Try
            Try : .email = EmailTextBox.Text : Catch : End Try
        End With
    End Sub
    Public Sub ObservatoryData_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Me.Visible = False
        ' A user's close is cancelled so the form is only hidden and can be shown again. e is
        ' Nothing when this is called directly.
        If e IsNot Nothing AndAlso e.CloseReason = CloseReason.UserClosing Then e.Cancel = True
        ' Updates data before autosaving, so callers see the values just shown.
        ds()
        ' saveconfig reduces this to its short name and stores it in filelast, so a later Save
        ' writes to ObservatoryLast.obs.
        Dim fn As String = "ObservatoryLast.obs"
        If Not String.IsNullOrEmpty(path) Then
            fn = My.Computer.FileSystem.CombinePath(path, fn)
        End If
        saveconfig(fn)
    End Sub

    Private Sub ObservatoryData_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' Any route that hides the form refreshes data from the boxes.
        If Not Me.Visible Then ds()
    End Sub
    ''' <summary>
    ''' Only path changes; filelast is kept, so the next Save writes the same short name into the
    ''' new folder.
    ''' </summary>
    Public Sub newpath(Optional initialpath As String = Nothing)
        Dim f As New FolderBrowserDialog
        If initialpath IsNot Nothing Then
            f.SelectedPath = initialpath
        Else
            f.SelectedPath = path
        End If
        f.Description = "Path for observatory data files"
        If f.ShowDialog() = DialogResult.OK Then path = f.SelectedPath
    End Sub
    Public Sub updateinfo()
        ' Shows the form, then sleeps 300 ms and pumps messages in each pass for as long as the
        ' form is not visible.
        Show()
        While Me.Visible = False
            System.Threading.Thread.Sleep(300)
            Application.DoEvents()
        End While
    End Sub
    Public Function sidbg() As Double()
        ' Needs at least two parts split on "-", ",", ";" or ":", each multiplied by 1000; for
        ' example, "20-25" gives {20000, 25000}. A single value or empty text returns Nothing, and
        ' a non-numeric part throws.
        Dim s As String() = SIDBGBox.Text.Split("-", ",", ";", ":")
        If s.Length > 1 Then
            Dim res(s.Length - 1) As Double
            For k As Integer = 0 To s.Length - 1
                res(k) = 1000 * CDbl(s(k))
            Next
            Return res
        End If
        Return Nothing
    End Function
    Public Function sidstations() As String
        ' Station names are joined by ", " in selection order; the result is Nothing when no
        ' station is selected.
        Dim res As String = Nothing
        For Each i As Integer In SIDTransmittersListBox.SelectedIndices
            If res Is Nothing Then
                res = SIDTransmittersListBox.Items(i)
            Else
                res &= ", " & SIDTransmittersListBox.Items(i)
            End If
        Next
        Return res
    End Function
    Public Function sidfreqlist() As Double()()
        ' Returns one pair per selected station, its frequency from SIDfreqs and a fixed 200; for
        ' example, selecting only MSF gives {{60000, 200}}. With no selection, cou - 1 is -1, so
        ' the result is an empty array.
        Dim cou As Integer = SIDTransmittersListBox.SelectedIndices.Count
        Dim res(cou - 1)() As Double
        For i As Integer = 0 To cou - 1
            res(i) = {SIDfreqs(SIDTransmittersListBox.SelectedIndices(i)), 200}
        Next
        Return res
    End Function
    Private Sub SIDExpandButton_Click(sender As Object, e As EventArgs) Handles SIDExpandButton.Click
        ' Switches between a tall form that shows the SID controls and a short form that hides
        ' them; the button text records which state is active.
        If SIDExpandButton.Text.Contains(">>") Then
            SIDExpandButton.Text = "SID<<"
            Me.Height = 418
        Else
            SIDExpandButton.Text = "SID>>"
            Me.Height = 160
        End If
    End Sub
    Private Sub MenuStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles MenuStrip1.ItemClicked

    End Sub
End Class
