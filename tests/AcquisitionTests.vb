Imports System.IO
Imports System.Net.Sockets
Imports SDRPlay2RSS

''' <summary>
''' Integrate and Stream from their buttons, against the stand-in receiver: 2 MHz sampling, frames
''' of 256, a 1 MHz span of 128 channels. The stand-in's tone, fs / 8 above the tuned frequency,
''' falls in channel 96.
''' </summary>
Public Class AcquisitionTests
    ''' <summary>
    ''' Channel 96 follows from the setup: fs / 8 is 250 kHz, and 1 MHz over 128 channels is 7812.5
    ''' Hz a channel, so the tone sits 32 channels above the centre channel 64.
    ''' </summary>
    Const tone As Integer = 96

    ''' <summary>
    ''' Selects the SPS sink, lets run stop once the status bar reports rows spectra, then reads
    ''' back the single SPS file under data; onlyfile fails if a second file is there.
    ''' </summary>
    Private Function integratesps(form As SDRPlay2RSS, rows As Integer, ByRef reader As RSS.SPSReader) As Short()()
        form.IntDataSinkBox.SelectedIndex = 1
        run(form, form.IntegrateButton, Function(s) s = "Integrating: " & rows & " spectra")
        Assert.True(Directory.Exists("data"), form.StatusText.Text)
        Return readsps(onlyfile("data", "*.sps"), reader)
    End Function

    <Fact>
    Sub IntegrateServesSpectraToTheRSSClient()
        Dim form = newform()
        configure(form)
        form.IntDataSinkBox.SelectedIndex = 0
        Dim client = Threading.Tasks.Task.Run(
            Function() As Tuple(Of String, Byte())
                Dim tcp As TcpClient = Nothing
                ' The server opens only after Integrate is clicked below, so the task retries
                ' every 100 ms until a connection is accepted.
                Do While tcp Is Nothing
                    Try
                        tcp = New TcpClient("127.0.0.1", 8888)
                    Catch ex As SocketException
                        Threading.Thread.Sleep(100)
                    End Try
                Loop
                Using tcp
                    Dim reader As New BinaryReader(tcp.GetStream())
                    Dim text As String = ""
                    Do While text.Count(Function(c) c = "|"c) < 5
                        text &= ChrW(reader.ReadByte())
                    Loop
                    ' One row is 128 channels of 2 bytes plus the FE FE terminator, 258 bytes.
                    Return Tuple.Create(text, reader.ReadBytes(2 * 128 + 2))
                End Using
            End Function)
        ' Integration is stopped only after the client task has completed, at a later status
        ' update, so its result is ready when run returns.
        run(form, form.IntegrateButton, Function(s) client.IsCompleted AndAlso s.StartsWith("Integrating"))
        Dim intro = client.Result.Item1, row = client.Result.Item2
        Assert.StartsWith("F ", intro)
        Assert.EndsWith("|C 128|A 16383|", intro)
        ' Each value comes high byte first, and the row lists channels in reverse, so Reverse puts
        ' channel 0 first before the tone is located.
        Dim values = Enumerable.Range(0, 128).Select(Function(i) CShort(row(2 * i) * 256 + row(2 * i + 1))).Reverse()
        Assert.Equal(tone, argmax(values))
        Assert.Equal(New Byte() {254, 254}, row.Skip(256).ToArray())
        Assert.Equal("Integrate", form.IntegrateButton.Text)
    End Sub

    <Fact>
    Sub IntegrateRecordsSPSFiles()
        Dim form = newform()
        configure(form)
        Dim reader As RSS.SPSReader = Nothing
        Dim rows = integratesps(form, 5, reader)
        Assert.Equal(5, rows.Length)
        Assert.Equal(1, reader.receivercount)
        Assert.Equal(128, CInt(reader.naxis2))
        Assert.All(rows, Sub(r) Assert.Equal(tone, argmax(r)))
        Assert.Equal(Now.ToString("yyMMdd"), Path.GetFileName(Path.GetDirectoryName(onlyfile("data", "*.sps"))))
    End Sub

    <Fact>
    Sub IntegrateWritesSIDFiles()
        Dim form = newform("16,28")
        ' NAA, 24 kHz, sits on the tone; MSF, 60 kHz, does not.
        Environment.SetEnvironmentVariable("MIR_SDR_TONE_HZ", "-78125")
        ' With the centre at 102125 Hz and the tone offset at -78125 Hz, the tone lands at 102125
        ' - 78125 = 24000 Hz, on the first station.
        configure(form, "centerfrequency", "0.102125")
        Directory.CreateDirectory("data")
        form.IntDataSinkBox.SelectedIndex = 2
        Try
            run(form, form.IntegrateButton, Function(s) s = "Integrating: 3 spectra")
        Finally
            ' Finally clears the variable even when the run fails, so the moved tone cannot reach
            ' later tests in the same process.
            Environment.SetEnvironmentVariable("MIR_SDR_TONE_HZ", Nothing)
        End Try
        Dim lines = File.ReadAllLines(onlyfile("data", "*SID.csv"))
        Assert.Contains("# StationId = 24000 60000", lines)
        Assert.Contains("# Site = Home", lines)
        ' The last line holds three comma-separated fields; the second, for the station on the
        ' tone, must exceed 100 times the magnitude of the third.
        Dim last = lines.Last().Split(","c)
        Assert.Equal(3, last.Length)
        Assert.True(CDbl(last(1)) > 100 * Math.Abs(CDbl(last(2))), lines.Last())
    End Sub

    <Fact>
    Sub SampleRateOutsideTheModelsRangeIsRefused()
        Dim form = newform()
        configure(form, "samplerate", "13.0")
        form.IntDataSinkBox.SelectedIndex = 1
        form.IntegrateButton.PerformClick()
        Assert.Contains("sample rate is out of range", form.StatusText.Text)
        ' The refusal reaches both the status bar and the log file in the working folder, and no
        ' acquisition starts, so no data folder exists.
        Assert.Contains("sample rate is out of range", File.ReadAllText("SDRPlay2RSS.log"))
        Assert.Equal("Integrate", form.IntegrateButton.Text)
        Assert.False(Directory.Exists("data"))
    End Sub

    <Fact>
    Sub RunArgumentStartsIntegratingAtOnce()
        Dim form = newform()
        configure(form)
        form.IntDataSinkBox.SelectedIndex = 1
        form.saveconfig("run.config")
        form.Dispose()
        ' The program runs through sh with exec, so the Process handle is the mono process itself
        ' and Kill reaches it; stderr is discarded.
        Dim start As New Diagnostics.ProcessStartInfo("sh", "-c 'exec mono """ & Path.Combine(Output, "SDRPlay2RSS.exe") & """ -run run.config 2>/dev/null'") With {.UseShellExecute = False}
        Using program = Diagnostics.Process.Start(start)
            Dim deadline = Now.AddSeconds(60)
            ' Polls every 200 ms until an SPS file appears, the program exits, or 60 seconds pass.
            Do Until Directory.Exists("data") AndAlso Directory.GetFiles("data", "*.sps", SearchOption.AllDirectories).Length > 0 OrElse Now > deadline OrElse program.HasExited
                Threading.Thread.Sleep(200)
            Loop
            If Not program.HasExited Then program.Kill()
        End Using
        Assert.NotEmpty(Directory.GetFiles("data", "*.sps", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Sub TransientExcisionCountsAndBlanksTheImpulses()
        Dim form = newform()
        configure(form, "logscale", "True")
        Dim console As New StringWriter
        Dim out = System.Console.Out
        System.Console.SetOut(console)
        Dim reader As RSS.SPSReader = Nothing
        Try
            ' The first click turns excision on; the second, after that recording is deleted so
            ' onlyfile finds one file again, turns it off.
            form.transCheckBox.PerformClick()
            Dim blanked = integratesps(form, 5, reader)
            Directory.Delete("data", True)
            form.transCheckBox.PerformClick()
            Dim kept = integratesps(form, 5, reader)
            ' The impulses raise the floor of the rows that hold one by about 10 dB.
            Assert.True(kept.Max(Function(r) r(10)) - blanked.Max(Function(r) r(10)) > 100)
        Finally
            System.Console.SetOut(out)
        End Try
        Assert.Contains("samples per trig 640.0", console.ToString())
        Assert.Contains("No transient events", console.ToString())
    End Sub

    <Fact>
    Sub SwitchedAntennasSendBothInOneRow()
        Dim form = newform()
        configure(form)
        form.SwitchedAntennaCheckBox.PerformClick()
        Dim reader As RSS.SPSReader = Nothing
        Dim rows = integratesps(form, 5, reader)
        Assert.Equal(2, reader.receivercount)
        Assert.All(rows, Sub(r)
                             ' A's and B's channels alternate in the file.
                             Assert.Equal(256, r.Length)
                             Assert.Equal(2 * tone, argmax(r))
                             ' The tone's A value minus its B value is divided by full scale 16383
                             ' and by 0.001; a difference of 98 counts gives 98 / 16383 / 0.001 ≈
                             ' 5.98, inside 5 to 7.
                             Assert.InRange((r(2 * tone) - r(2 * tone + 1)) / 16383.0 / 0.001, 5.0, 7.0)
                         End Sub)
    End Sub

    <Fact>
    Sub BackgroundSubtractionLeavesTheOffset()
        Dim form = newform()
        configure(form, "backgroundaverageenable", "True", "backgroundaveragecount", "3", "integraterecordtime", "0.4")
        form.transCheckBox.PerformClick()
        Dim reader As RSS.SPSReader = Nothing
        Dim rows = integratesps(form, 7, reader)
        Assert.Equal(tone, argmax(rows(0)))
        ' 0.1 offset at full scale 16383.
        ' Blanked impulses spread the tone into its neighbours, differently from row to row.
        Dim steady = Enumerable.Range(0, 128).Where(Function(c) c = tone OrElse Math.Abs(c - tone) > 15)
        ' 1638 is 0.1 × 16383 rounded down; each checked value may stray by 40 counts.
        Assert.All(rows.Skip(3), Sub(r) Assert.All(steady, Sub(c) Assert.InRange(r(c), 1638 - 40, 1638 + 40)))
    End Sub

    <Fact>
    Sub FilterBankKeepsTheToneInItsChannel()
        Dim form = newform()
        configure(form)
        form.PolyphaseFilterBankToolStripMenuItem.PerformClick()
        Dim reader As RSS.SPSReader = Nothing
        Dim rows = integratesps(form, 5, reader)
        Assert.All(rows, Sub(r) Assert.Equal(tone, argmax(r)))
        Assert.Equal("Integrating: 5 spectra", form.StatusText.Text)
    End Sub

    <Fact>
    Sub StreamWritesRawSamples()
        Dim form = newform()
        configure(form, "streamingrecordtime", "0.05", "strdatasinkbox", "1")
        ' The stop predicate never accepts, so the stream ends by its own record time.
        run(form, form.StreamingButton, Function(s) False)
        Dim bytes = File.ReadAllBytes(onlyfile("data", "*.dat"))
        Assert.Equal(391 * 256 * 4, bytes.Length)
        ' The phase turns by 2 pi / 8 a sample.
        Dim re, im As Double
        ' Summing each sample times the conjugate of the one before gives the mean phase step;
        ' starting at sample 1000 skips the start of the stream.
        For n As Integer = 1000 To 2000
            Dim i0 = BitConverter.ToInt16(bytes, 4 * n), q0 = BitConverter.ToInt16(bytes, 4 * n + 2)
            Dim i1 = BitConverter.ToInt16(bytes, 4 * n + 4), q1 = BitConverter.ToInt16(bytes, 4 * n + 6)
            re += CDbl(i1) * i0 + CDbl(q1) * q0
            im += CDbl(q1) * i0 - CDbl(i1) * q0
        Next
        Assert.Equal(Math.PI / 4, Math.Atan2(im, re), 2)
    End Sub

    <Fact>
    Sub StreamStoppedEarlyKeepsWhatWasTaken()
        Dim form = newform()
        configure(form, "streamingrecordtime", "10", "strdatasinkbox", "1")
        run(form, form.StreamingButton, Function(s) s = "Streaming: 2%")
        Dim length = New FileInfo(onlyfile("data", "*.dat")).Length
        ' At 2 MHz, 10 s is 78125 frames of 1024 bytes; the file must hold between one frame and a
        ' tenth of that, in whole frames only.
        Assert.InRange(length, 1024, 78125 * 1024 \ 10)
        Assert.Equal(0, length Mod 1024)
        Assert.Equal("Stream", form.StreamingButton.Text)
    End Sub

    <Fact>
    Sub StreamWritesOneSpectrumPerFrame()
        Dim form = newform()
        configure(form, "streamingrecordtime", "0.05", "strdatasinkbox", "0")
        run(form, form.StreamingButton, Function(s) False)
        Dim reader As RSS.SPSReader = Nothing
        Dim rows = readsps(onlyfile("data", "*.sps"), reader)
        Assert.Equal(391, rows.Length)
        Assert.All(rows, Sub(r) Assert.Equal(tone, argmax(r)))
    End Sub
End Class
