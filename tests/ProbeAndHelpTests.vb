Imports System.IO

Public Class ProbeAndHelpTests
    ''' <summary>Answers the message box the code under test shows, as a user clicks OK.</summary>
    Shared Function AnswerMessageBoxes() As Timer
        ' Every 200 ms the timer closes each open form whose type name contains MessageBox. The
        ' caller disposes the timer to stop it.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               ' The list is copied first because closing a form changes
                               ' Application.OpenForms while it is being walked.
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                   If f.GetType().Name.Contains("MessageBox") Then f.Close()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    <Fact>
    Sub ProbeListsTheReceiver()
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_HWVER", "2")
        Dim log As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "SDRplayProbe.log")
        ' An old log is removed so the checks see only what this probe writes.
        If File.Exists(log) Then File.Delete(log)
        Using AnswerMessageBoxes()
            DebugProbes.TestApi3Probe()
        End Using
        ' The model value is cleared after the probe so that it does not reach later tests.
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_HWVER", Nothing)
        Dim text = File.ReadAllText(log)
        Assert.Contains("Open rc=0", text)
        Assert.Contains("GetDevices rc=0 count=1", text)
        Assert.Contains("SerNo='SIM0000001' hwVer=2 ", text)
    End Sub

    <Fact>
    Sub HelpItemsHandTheirTargetToCmd()
        ' A cmd first on PATH that notes what it was asked to start.
        Dim folder = NewFolder(), noted = Path.Combine(folder, "started")
        ' The script appends all of its arguments, as one line, to the noted file.
        File.WriteAllText(Path.Combine(folder, "cmd"), "#!/bin/sh" & vbLf & "echo ""$@"" >> '" & noted & "'" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(folder, "cmd")).WaitForExit()
        Dim searchPath = Environment.GetEnvironmentVariable("PATH")
        ' The folder goes first on PATH, joined with a colon, so this cmd is found before any
        ' other.
        Environment.SetEnvironmentVariable("PATH", folder & ":" & searchPath)
        Try
            Using form = OpenMainForm()
                form.OnlineHelpMenuItem.PerformClick()
                form.SDRPlaylogMenuItem.PerformClick()
                form.SDRPlay2RSSlogMenuItem.PerformClick()
                Dim deadline = Now.AddSeconds(10)
                ' The started processes run on their own, so the test polls for up to ten seconds
                ' until three lines are noted.
                While (Not File.Exists(noted) OrElse File.ReadAllLines(noted).Length < 3) AndAlso Now < deadline
                    Threading.Thread.Sleep(100)
                End While
            End Using
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
        End Try
        Dim lines = File.ReadAllLines(noted)
        ' The lines are sorted because the three starts may finish in any order.
        Array.Sort(lines, StringComparer.Ordinal)
        Assert.Equal({"/c start SDRPlay.log", "/c start SDRPlay2RSS.log", "/c start http://help.example/SDRPlay2RSS/doc/SDRPlay2RSS.html"}, lines)
    End Sub
End Class
