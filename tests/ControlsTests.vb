''' <summary>
''' The receiver controls of the main form while Integrate runs (FD->SID, no client needed) on a
''' stand-in RSP2, and while idle.
''' </summary>
Public Class ControlsTests
    Implements IDisposable

    Public Sub New()
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_HWVER", "2")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("SDRPLAY_STUB_HWVER", Nothing)
    End Sub

    ''' <summary>Runs actions once Integrate has started, then stops it.</summary>
    Shared Sub WhileRunning(form As SDRPlay2RSS, actions As Action(Of SDRPlay))
        Configure(form, NewFolder(), "intdatasinkbox", "2")
        WhenRunning(form, 500, Sub()
                                   actions(CType(GetPrivate(form, "device"), SDRPlay))
                                   form.IntegrateButton.PerformClick()
                               End Sub)
        form.IntegrateButton.PerformClick()
    End Sub

    <Fact>
    Sub GainOffsetAndScaleWithLinkWhileRunning()
        Dim dB As Double = 10 ^ (2 / 20)
        Using form = OpenMainForm()
            Dim seen As New List(Of Double)
            WhileRunning(form, Sub(device)
                                   form.GRLinkCheckBox.Checked = True
                                   ' Log scale: one step up moves the offset by 1.
                                   form.GainUpButton.PerformClick()
                                   seen.AddRange({device.GainReduction, device.Offset})
                                   ' Linear scale: one step down divides the scale by 1.259, multiplies the offset.
                                   form.LogScaleMenuItem.PerformClick()
                                   form.GainDownButton.PerformClick()
                                   seen.AddRange({device.GainReduction, device.RSSScale, device.Offset})
                                   form.OffsetIncrementBox.Text = "0.5"
                                   form.OffsetUpButton.PerformClick()
                                   seen.Add(device.Offset)
                                   ' Enter in the scale box: with Link the offset follows the scale.
                                   form.RSSScaleBox.Text = "0.02"
                                   CallPrivate(form, "RSSScaleBox_KeyPress", form.RSSScaleBox, New KeyPressEventArgs(ChrW(13)))
                                   seen.AddRange({device.RSSScale, device.Offset})
                               End Sub)
            Assert.Equal(8, seen.Count)
            Assert.Equal({41.0, 1.0, 40.0}, seen.Take(3))
            Assert.Equal(0.01 / dB, seen(3), 6)
            Assert.Equal(dB, seen(4), 6)
            Assert.Equal(dB + 0.5, seen(5), 6)
            Assert.Equal(0.02, seen(6), 6)
            Assert.Equal((dB + 0.5) * (0.01 / dB) / 0.02, seen(7), 6)
            ' The run's settings stay for the next.
            Assert.Equal("Gain reduction (40)", form.GainReductionBox.Text)
            form.OffsetUpButton.PerformClick()
            Assert.Equal(((dB + 0.5) * (0.01 / dB) / 0.02 + 0.5).ToString(), form.OffsetLabel.Text)
        End Using
    End Sub

    <Fact>
    Sub AntennaTunerAndBiasTMenusFollowTheReceiver()
        Using form = OpenMainForm()
            ' Idle and before any receiver was seen, every antenna and the tuner menu are offered.
            Assert.True(form.AntennaCMenuItem.Enabled)
            Assert.True(form.RspDuoTunerMenuItem.Enabled)
            Dim seen As New List(Of Object)
            WhileRunning(form, Sub(device)
                                   seen.AddRange({form.AntennaCMenuItem.Enabled, form.RspDuoTunerMenuItem.Enabled, form.BiasTCheckBox.Enabled})
                                   form.AntennaHiZMenuItem.PerformClick()
                                   form.BiasTCheckBox.PerformClick()
                                   form.Tuner2MenuItem.PerformClick()
                                   seen.AddRange({device.SelectedAntenna, form.AntennaHiZMenuItem.Checked, device.BiasT, form.Tuner2MenuItem.Checked})
                               End Sub)
            Assert.Equal(New Object() {False, False, True, SdrplayApi3Adapter.AntennaPort.HiZ, True, True, False}, seen)
            ' After the run the RSP2's ports stay offered as it has them, and Hi-Z is kept.
            Assert.False(form.AntennaCMenuItem.Enabled)
            Assert.True(form.AntennaHiZMenuItem.Checked)
        End Using
    End Sub
End Class
