Imports System.Drawing
Imports System.IO

''' <summary>
''' Each test builds the main form and drives it through its public controls, menu items and
''' buttons. Private fields and methods are reached by reflection where nothing public exposes them.
''' Most checks end on the status bar text.
''' </summary>
Public Class MainFormTests
    <Fact>
    Sub StartShowsInitialized()
        Using form = OpenMainForm()
            Assert.Equal("Initialized.", form.StatusText.Text)
            Assert.Equal(5, form.FrameSizeBox1.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Sub SavedConfigLoadsBackWithTheSameValues()
        Dim path As String = IO.Path.Combine(NewFolder(), "a.config")
        Using form = OpenMainForm()
            form.CenterFrequencyBox.Text = "100.5"
            form.RFBandwidthBox.SelectedIndex = 3
            form.RecordRangeBox.Text = "1.2"
            form.SampleRateBox.Text = "8"
            form.FrameSizeBox1.SelectedIndex = 7
            form.IntDataSinkBox.SelectedIndex = 2
            form.SIDRetriesBox.SelectedIndex = 4
            ' Only the log scale item is clicked here, yet the reload below expects the stream log
            ' scale item to be checked as well.
            form.LogScaleMenuItem.PerformClick()
            form.RSS14BitMenuItem.PerformClick()
            form.GainUpButton.PerformClick()
            ' IntegrateDataPath is private and has no control, so it is set by reflection. Its
            ' non-ASCII text checks that such characters survive the save and the load.
            GetType(SDRPlay2RSS).GetField("IntegrateDataPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(form, "Žirmūnai")
            form.saveconfig(path)
        End Using
        Using form = OpenMainForm()
            Assert.Equal(path, form.loadconfig(path))
            Assert.Equal("100.5", form.CenterFrequencyBox.Text)
            Assert.Equal(3, form.RFBandwidthBox.SelectedIndex)
            Assert.Equal("1.2", form.RecordRangeBox.Text)
            Assert.Equal("8", form.SampleRateBox.Text)
            Assert.Equal(7, form.FrameSizeBox1.SelectedIndex)
            Assert.Equal(2, form.IntDataSinkBox.SelectedIndex)
            Assert.Equal(4, form.SIDRetriesBox.SelectedIndex)
            Assert.True(form.LogScaleMenuItem.Checked)
            Assert.True(form.StreamLogScaleMenuItem.Checked)
            Assert.True(form.RSS14BitMenuItem.Checked)
            ' The label uses the same pattern that sprintf is tested with in Module1Tests, so only
            ' the gain number left after the button click decides it.
            Assert.Equal("Gain reduction (41)", form.GainReductionBox.Text)
            Assert.Equal("Žirmūnai", GetPrivate(form, "IntegrateDataPath"))
            Assert.Equal("Configuration loaded.", form.StatusText.Text)
        End Using
    End Sub

    <Fact>
    Sub RunWithAMissingConfigSaysSo()
        File.WriteAllText("ObservatoryLast.obs", Obs)
        Using form As New SDRPlay2RSS()
            ' The private method takes one argument: an array whose first item is the program
            ' name, as a command line arrives.
            CallPrivate(form, "ProcessStartupArguments", New Object() {New String() {"SDRPlay2RSS.exe", "-run", "missing.config"}})
            form.Show()
            ' The message is read only after the form is shown and pending window messages have
            ' run.
            Application.DoEvents()
            Assert.Equal("Startup configuration not found: missing.config", form.StatusText.Text)
        End Using
    End Sub

    <Fact>
    Sub EveryRunArgumentFormLoadsTheConfigAndAsksForARun()
        Dim path As String = IO.Path.Combine(NewFolder(), "b.config")
        Using form = OpenMainForm()
            form.CenterFrequencyBox.Text = "50"
            form.saveconfig(path)
        End Using
        ' Six spellings of a run request: switch and path apart, a slash switch, a colon or an
        ' equals sign between them, the switch glued to the path, and a bare path.
        For Each args In {({"-run", path}), ({"/run", path}), ({"-run:" & path}), ({"-run=" & path}), ({"-run" & path}), ({path})}
            Using form As New SDRPlay2RSS()
                ' Wrapping the array in an Object array keeps it as the single parameter instead
                ' of spreading its strings as separate arguments.
                CallPrivate(form, "ProcessStartupArguments", New Object() {{"SDRPlay2RSS.exe"}.Concat(args).ToArray()})
                Assert.True(CBool(GetPrivate(form, "runimmediate")), String.Join(" ", args))
                Assert.Equal("50", form.CenterFrequencyBox.Text)
            End Using
        Next
    End Sub

    <Fact>
    Sub ClosingWritesTheConfigTheNextStartLoads()
        Using form = OpenMainForm()
            form.IntTimeBox.Text = "0.5"
            ' Close is expected to save the settings, because the next form is only shown and must
            ' still find the 0.5 integration time.
            form.Close()
        End Using
        Using form As New SDRPlay2RSS()
            form.Show()
            Assert.Equal("0.5", form.IntTimeBox.Text)
            Assert.Equal("Initialized.", form.StatusText.Text)
        End Using
    End Sub

    <Fact>
    Sub ControlCommandsWithoutAReceiverAreRefused()
        Using form = OpenMainForm()
            ' Replies echo the request number before the first bar. A request with no command is
            ' refused for that reason before the receiver state matters.
            Assert.Equal("5|ERROR|MISSING_COMMAND", CallPrivate(form, "HandleRssControlCommand", "5"))
            Assert.Equal("5|ERROR|RECEIVER_NOT_RUNNING", CallPrivate(form, "HandleRssControlCommand", "5|HELLO"))
            Assert.Equal("6|ERROR|RECEIVER_NOT_RUNNING", CallPrivate(form, "HandleRssControlCommand", "6|SET|GR|30"))
        End Using
    End Sub
End Class

Public Class DarkModeTests
    <Fact>
    Sub DarkModeStylesOpenAndNewFormsAndIsStored()
        Using form = OpenMainForm()
            ' The toggle sits in the File menu of the first main form of the process.
            Dim item = CType(GetType(SDRPlay2RSS).Assembly.GetType("SDRPlay2RSS.DarkTheme").GetField("DarkModeMenuItem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), ToolStripMenuItem)
            ' dark is the mode the click below turns on, the opposite of the current one. The
            ' item's text names that mode.
            Dim dark As Boolean = Not DarkTheme.IsDarkMode
            Assert.Equal(If(dark, "&Dark mode", "&Light mode"), item.Text)
            item.PerformClick()
            Try
                Dim window = If(dark, Color.FromArgb(32, 32, 32), SystemColors.Control)
                Assert.Equal(window, form.BackColor)
                ' A form created after the switch takes the same window colour, and its list box
                ' gets a lighter grey.
                Using list As New FormSelectDevice()
                    Assert.Equal(window, list.BackColor)
                    Assert.Equal(If(dark, Color.FromArgb(55, 55, 58), SystemColors.Window), list.ListBox1.BackColor)
                End Using
                ' The choice is stored as 1 or 0 under DarkMode in the application's user registry
                ' key.
                Assert.Equal(If(dark, 1, 0), CInt(Application.UserAppDataRegistry.GetValue("DarkMode")))
            Finally
                ' The second click restores the theme and the stored value for the tests that
                ' follow.
                item.PerformClick()
            End Try
        End Using
    End Sub
End Class
