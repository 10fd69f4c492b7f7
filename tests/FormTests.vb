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
        ' After saving, every control is changed and both menu items are clicked again to clear
        ' them, so loading must restore each one.
        form.saveconfig("saved.config")
        form.CenterFrequencyBox.Text = "1.0"
        form.SampleRateBox.Text = "2.0"
        form.FrameSizeBox1.SelectedIndex = 0
        form.IntDataSinkBox.SelectedIndex = 0
        form.PolyphaseFilterBankToolStripMenuItem.PerformClick()
        form.LogScaleMenuItem.PerformClick()

        ' loadconfig returns the file it loaded; both paths are made full before comparing.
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
        ' newform is called for its fresh working folder and its ObservatoryLast.obs, whose
        ' observer is Ada.
        newform()
        Dim obs As New ObservatoryData(Nothing, "ObservatoryLast.obs")
        Assert.Equal("Ada", obs.data.observer)
        obs.ObserverBox.Text = "Grace"
        obs.LatitudeBox.Text = "-33.9"
        obs.SIDTransmittersListBox.SelectedIndices.Clear()
        ' Indices 3 and 8 come back from the saved file as the stations SAQ and NWC, joined by a
        ' comma and a space.
        obs.SIDTransmittersListBox.SelectedIndices.Add(3)
        obs.SIDTransmittersListBox.SelectedIndices.Add(8)
        obs.saveconfig("saved.obs")

        Dim loaded As New ObservatoryData(Nothing, "saved.obs")
        Assert.Equal("Grace", loaded.data.observer)
        Assert.Equal(-33.9, loaded.data.latitude)
        ' The observatory name, Home in the harness file, is held in the f field.
        Assert.Equal("Home", loaded.data.f)
        Assert.Equal({3, 8}, loaded.SIDTransmittersListBox.SelectedIndices.Cast(Of Integer)())
        Assert.Equal("SAQ, NWC", loaded.sidstations())
    End Sub

    <Fact>
    Sub ObservatoryWithoutTransmittersKeepsSpanAndBackground()
        newform()
        Dim obs As New ObservatoryData(Nothing, "ObservatoryLast.obs")
        ' With no transmitter selected, the saved file must still carry the SID span and
        ' background range.
        obs.SIDTransmittersListBox.SelectedIndices.Clear()
        obs.SIDSpanBox.Text = "0.7"
        obs.SIDBGBox.Text = "40-41"
        obs.saveconfig("none.obs")

        Dim loaded As New ObservatoryData(Nothing, "none.obs")
        Assert.Empty(loaded.SIDTransmittersListBox.SelectedIndices)
        Assert.Equal("0.7", loaded.SIDSpanBox.Text)
        Assert.Equal("40-41", loaded.SIDBGBox.Text)
    End Sub

    <Fact>
    Sub ObservatorySaveAfterCloseWritesTheLoadedFile()
        newform()
        File.Copy("ObservatoryLast.obs", "mine.obs")
        Dim obs As New ObservatoryData(Nothing, "ObservatoryLast.obs")
        ' After loading mine.obs and closing the window, Save writes to the loaded file, leaving
        ' ObservatoryLast.obs with Ada.
        obs.loadconfig("mine.obs")
        obs.Show()
        obs.Close()
        Assert.False(obs.Visible)
        obs.ObserverBox.Text = "Grace"
        obs.SaveToolStripMenuItem.PerformClick()
        Assert.Equal("Grace", New ObservatoryData(Nothing, "mine.obs").data.observer)
        Assert.Equal("Ada", New ObservatoryData(Nothing, "ObservatoryLast.obs").data.observer)
    End Sub

    <Fact>
    Sub GainButtonsSetTheReceiversGainReduction()
        Dim form = newform()
        form.GainUpButton.PerformClick()
        form.GainUpButton.PerformClick()
        form.GainDownButton.PerformClick()
        ' Starting from 40, two steps up and one down leave 41.
        Assert.Equal("Gain reduction (41)", form.GainReductionBox.Text)

        ' With a device open, as Integrate and Stream open it, the receiver takes the value.
        Dim cfg As New SDRPlay.rspConfig
        Dim device As New SDRPlay(27000000.0, SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_1_536, 2000000.0, 256, cfg)
        ' The form keeps its receiver in a private field, set here through reflection.
        form.GetType().GetField("device", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(form, device)
        form.GRLinkCheckBox.Checked = True
        form.GainUpButton.PerformClick()
        Assert.Equal(42, device.GainReduction)
        ' The device reports its gain as 100 minus the gain reduction, 58 here.
        Assert.Equal(100 - 42, device.gain)
        Assert.Equal("Gain reduction (42)", form.GainReductionBox.Text)
        Assert.Equal(1.2589254117941673, device.RSSScale, 9)
        ' Offset follows the new scale: 0.1 divided by RSSScale.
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

    <Fact>
    Sub RSP2OptionsReachTheReceiver()
        ' The hardware version is set before the SDRPlay is built, and cleared in Finally along
        ' with Uninit even when an assertion fails.
        Environment.SetEnvironmentVariable("MIR_SDR_HWVER", "2")
        Try
            Dim cfg As New SDRPlay.rspConfig With {.antennaSelect = SDRPlay.mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_B, .rsp2notchEnable = True}
            Dim device As New SDRPlay(27000000.0, SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_1_536, 2000000.0, 256, cfg)
            ' Asking for antenna B with the notch enabled must leave the broadcast notch filter
            ' on.
            Assert.True(device.bcastNotchFilter)

            ' Antenna B gives half of A's amplitude, 2000 at 40 dB gain reduction.
            Dim xi(device.samplesperpacket - 1), xq(device.samplesperpacket - 1) As Short, first As UInteger, g, r, f As Integer
            Assert.Equal(SDRPlay.mir_sdr_ErrT.mir_sdr_Success, SDRPlay.mir_sdr_ReadPacket(xi, xq, first, g, r, f))
            ' The mean amplitude of samples 1 to 1000 must be within 10% of 1000.
            Assert.InRange(Enumerable.Range(1, 1000).Average(Function(i) Math.Sqrt(CDbl(xi(i)) ^ 2 + CDbl(xq(i)) ^ 2)), 900, 1100)

            ' Setting the gain reduction for the on setting to 45 must switch the LNA on.
            device.GainReduction(SDRPlay.lnaoptions.onsetting) = 45
            Assert.Equal(SDRPlay.EnableDisable.enable, device.LNA)
        Finally
            Environment.SetEnvironmentVariable("MIR_SDR_HWVER", Nothing)
            SDRPlay.mir_sdr_Uninit()
        End Try
    End Sub
End Class
