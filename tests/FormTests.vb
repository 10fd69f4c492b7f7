Imports System.IO
Imports SDRPlay2RSS

Public Class FormTests
    <Fact>
    Sub ConfigurationSavedThenLoadedComesBack()
        Dim form = newform()
        form.CenterFrequencyBox.Text = "14.2"
        form.SampleRateBox.Text = "6.0"
        form.FrameSizeBox1.SelectedIndex = 7
        form.IntDataSinkBox.SelectedIndex = 2
        form.PolyphaseFilterBankToolStripMenuItem.PerformClick()
        form.LogScaleMenuItem.PerformClick()
        form.saveconfig("saved.config")
        form.CenterFrequencyBox.Text = "1.0"
        form.SampleRateBox.Text = "2.0"
        form.FrameSizeBox1.SelectedIndex = 0
        form.IntDataSinkBox.SelectedIndex = 0
        form.PolyphaseFilterBankToolStripMenuItem.PerformClick()
        form.LogScaleMenuItem.PerformClick()

        Assert.Equal(Path.GetFullPath("saved.config"), Path.GetFullPath(form.loadconfig("saved.config")))
        Assert.Equal("14.2", form.CenterFrequencyBox.Text)
        Assert.Equal("6.0", form.SampleRateBox.Text)
        Assert.Equal(7, form.FrameSizeBox1.SelectedIndex)
        Assert.Equal(2, form.IntDataSinkBox.SelectedIndex)
        Assert.True(form.PolyphaseFilterBankToolStripMenuItem.Checked)
        Assert.True(form.LogScaleMenuItem.Checked)
        Assert.Equal("Configuration loaded.", form.StatusText.Text)
    End Sub

    <Fact>
    Sub ObservatorySavedThenLoadedComesBack()
        newform()
        Dim obs As New ObservatoryData(Nothing, "ObservatoryLast.obs")
        Assert.Equal("Ada", obs.data.observer)
        obs.ObserverBox.Text = "Grace"
        obs.LatitudeBox.Text = "-33.9"
        obs.SIDTransmittersListBox.SelectedIndices.Clear()
        obs.SIDTransmittersListBox.SelectedIndices.Add(3)
        obs.SIDTransmittersListBox.SelectedIndices.Add(8)
        obs.saveconfig("saved.obs")

        Dim loaded As New ObservatoryData(Nothing, "saved.obs")
        Assert.Equal("Grace", loaded.data.observer)
        Assert.Equal(-33.9, loaded.data.latitude)
        Assert.Equal("Home", loaded.data.f)
        Assert.Equal({3, 8}, loaded.SIDTransmittersListBox.SelectedIndices.Cast(Of Integer)())
        Assert.Equal("SAQ, NWC", loaded.sidstations())
    End Sub

    <Fact>
    Sub GainButtonsSetTheReceiversGainReduction()
        Dim form = newform()
        form.GainUpButton.PerformClick()
        form.GainUpButton.PerformClick()
        form.GainDownButton.PerformClick()
        Assert.Equal("Gain reduction (41)", form.GainReductionBox.Text)

        ' With a device open, as Integrate and Stream open it, the receiver takes the value.
        Dim cfg As New SDRPlay.rspConfig
        Dim device As New SDRPlay(27000000.0, SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_1_536, 2000000.0, 256, cfg)
        form.GetType().GetField("device", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(form, device)
        form.GRLinkCheckBox.Checked = True
        form.GainUpButton.PerformClick()
        Assert.Equal(42, device.GainReduction)
        Assert.Equal(100 - 42, device.gain)
        Assert.Equal("Gain reduction (42)", form.GainReductionBox.Text)
        Assert.Equal(1.2589254117941673, device.RSSScale, 9)
        Assert.Equal(0.1 / 1.2589254117941673, device.Offset, 9)

        ' The stand-in receiver refuses more than 59 dB: the form shows what it kept.
        For i As Integer = 43 To 60
            form.GainUpButton.PerformClick()
        Next
        Assert.Equal(59, device.GainReduction)
        Assert.Equal("Gain reduction (59)", form.GainReductionBox.Text)
        Assert.Equal(1.2589254117941673 ^ 18, device.RSSScale, 6)
        SDRPlay.mir_sdr_Uninit()
    End Sub
End Class
