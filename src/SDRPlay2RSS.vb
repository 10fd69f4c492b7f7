' Drives an SDRPlay receiver from a Windows form, running integrate and streaming acquisitions,
' saving settings to tagged text files and passing live control changes to an open device.
' Settings live in three places: the form's fields and controls, the devconfig structure handed to
' the device constructor, and the SDRPlay object itself while acquire runs. Live-setting handlers
' update the form side and, when device is not Nothing, copy the change onto the device as well.
' At startup the form reads the command line and ReceiverLast.config, and Shown may start an
' integration at once. FormClosed writes ReceiverLast.config back. acquire creates the device,
' applies the form's settings, runs the supplied action and then drops the device, so handlers go
' back to working on the stored values.
Imports System.IO
Imports System.Threading
Imports SDRPlay2RSS.SDRPlay


Public Class SDRPlay2RSS
    Dim bgcolor As Color


    ''' <summary>
    ''' Holds a device only while acquire is running. Many handlers and loadconfig branch on it
    ''' being Nothing, and acquire's Finally block sets it back to Nothing.
    ''' </summary>
    Dim device As SDRPlay
    ''' <summary>
    ''' Is the value shown in GainReductionBox and handed to device.GainReduction. While a device is
    ''' open, changegain overwrites it with whatever the device reads back.
    ''' </summary>
    Dim gr As Integer = 40
    ''' <summary>
    ''' Is used as the starting device.Offset in acquire. Offset button clicks made during an
    ''' acquisition change device.Offset only, so this field keeps its earlier value.
    ''' </summary>
    Dim offset As Double = 0.1
    Dim backgroundaveragecount As Integer = 10
    Dim Streamingrecordtime As Double = 10.0
    Dim Integraterecordtime As Double = 10.0

    Dim StreamingDataPath As String = "."
    Dim IntegrateDataPath As String = "."
    Dim FilterTapsPath As String = "."
    ''' <summary>
    ''' Set while an acquisition of that kind is in progress. These flags keep the other button from
    ''' starting a second run and block changes to observatory data.
    ''' </summary>
    Dim streamingbusy As Boolean = False
    Dim integratebusy As Boolean = False
    ''' <summary>
    ''' Uses the single-argument Timer constructor, so the timer never fires until bgtimerhandler
    ''' arms it with Change.
    ''' </summary>
    Dim bgtimer As Threading.Timer
    Dim obs As ObservatoryData

    Private devconfig As rspConfig
    ''' <summary>
    ''' Equals 10^0.1, the power ratio of one decibel. changegain raises it to the step size, so a 2
    ''' dB step scales by about 1.585.
    ''' </summary>
    Dim dB As Double = 1.2589254117941673
    ''' <summary>
    ''' Holds the last configuration file that was loaded or saved. Save reuses it, and loadconfig
    ''' and saveconfig return it when the user cancels their dialogs.
    ''' </summary>
    Dim filelast As String = Nothing

    ''' <summary>
    ''' Set by a "run" command-line argument. It skips the ReceiverLast.config load, and Shown then
    ''' starts an integration on its own.
    ''' </summary>
    Dim runimmediate As Boolean = False
    ''' <summary>
    ''' Counted in samples and edited in thousands. The initial 150000 shows as 150 in
    ''' SwAntPauseTextBox_Click.
    ''' </summary>
    Dim swantpausesamples As Double = 150000

    Private Sub SDRPlay2RSS_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' No running processes may terminate badly.
        obs.ObservatoryData_FormClosing(Nothing, Nothing)
    End Sub

    Private Sub SDRPlay2RSS_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim x As Integer
        Dim argstring As String
        RFBandwidthBox.SelectedIndex = 7
        GainReductionBox.Text = sprintf("Gain reduction (%d)", gr)

        ' Setting SelectedIndex 7 above fires RFBandwidthBox_SelectedIndexChanged, which fills
        ' RecordRangeBox with 8.000 before any configuration is loaded.
        OffsetLabel.Text = sprintf("%-3.1f", offset)
        FrameSizeBox1.SelectedIndex = 5
        StrDataSinkBox.SelectedIndex = 0
        IntDataSinkBox.SelectedIndex = 0
        SIDRetriesBox.SelectedIndex = 0

        ' Reset firmware changeable settings.
        devconfig.biasT = False
        devconfig.rsp1abroadcastnotchEnable = False
        devconfig.rsp1adabnotchEnable = False
        devconfig.rsp2notchEnable = False
        devconfig.antennaSelect = SDRPlay.mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_A

        ' Allowed delimiters are " -", "," and ";"
        argstring = System.Environment.CommandLine
        ' The command line is split on " -", "," and ";". Element 0 is the program part and is
        ' skipped. For example, "prog.exe -run my.config" gives "prog.exe" and "run my.config",
        ' and the second becomes loadconfig("my.config").
        Dim args As String() = argstring.Split(New String() {" -", ",", ";"}, StringSplitOptions.RemoveEmptyEntries)
        For x = 1 To args.Length - 1
            Dim s As String = args(x)
            ' The match is case-insensitive. A bare "run" with no file name starts at once on the
            ' control defaults, because the last-configuration load below is skipped.
            If s.ToLower().StartsWith("run") Then
                runimmediate = True
                If s.Length > 3 Then
                    loadconfig(s.Substring(3).Trim())
                End If
            End If
        Next

        If Not runimmediate Then
            ' Do background load regardless of temp file.
            filelast = loadconfig(My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CurrentDirectory, "ReceiverLast.config"))
        End If
        ' observatory.
        If obs Is Nothing Then
            obs = New ObservatoryData(Nothing, "ObservatoryLast.obs")
        End If

        StatusText.Text = "Initialized."
        ' Initialization and configuration must be done before setting up background subtraction.
        bgtimer = New Threading.Timer(AddressOf bgtimerhandler)
    End Sub


    ' The configuration is defined in an XML file format for easy display.
    ' Configuration parameters not covered in the ini file are acquired from the controls.
    ' The filename is returned for use as last filename.

    Public Function loadconfig(Optional filename As String = Nothing) As String
        Dim s, datapath As String

        If device Is Nothing Then
            If String.IsNullOrEmpty(filename) Then
                Dim openFileDialog1 As New OpenFileDialog
                openFileDialog1.CheckFileExists = True
                openFileDialog1.Filter = "Config files|*.config"
                openFileDialog1.Title = "Load configuration"
                openFileDialog1.RestoreDirectory = True
                openFileDialog1.ShowDialog()
                filename = openFileDialog1.FileName
            End If

            If Not String.IsNullOrEmpty(filename) AndAlso My.Computer.FileSystem.FileExists(filename) Then
                ' Read as ASCII text, matching the encoding saveconfig writes with.
                s = My.Computer.FileSystem.ReadAllText(filename, System.Text.Encoding.ASCII)
                Try
                    CenterFrequencyBox.Text = XMLTag(s, "centerfrequency", False)
                Catch
                End Try
                Try
                    ' The bandwidth index is set before RecordRangeBox. Its change handler writes
                    ' a default record range, and the saved recordrange on the next step then
                    ' replaces it.
                    RFBandwidthBox.SelectedIndex = XMLTag(s, "rfbandwidth", False)
                Catch
                End Try
                Try
                    SampleRateBox.Text = XMLTag(s, "samplerate", False)
                Catch
                End Try
                Try
                    FrameSizeBox1.SelectedIndex = XMLTag(s, "framesize", False)
                Catch
                End Try
                Try
                    RecordRangeBox.Text = XMLTag(s, "recordrange", False)
                Catch
                End Try
                Try
                    ' The saved value is stored inverted on purpose. The Click handler below
                    ' toggles it back and in doing so also updates devconfig.pfb and clears the
                    ' window function when the filter bank is on.
                    PolyphaseFilterBankToolStripMenuItem.Checked = Not CBool(XMLTag(s, "filterbank", False))
                Catch
                End Try
                PolyphaseFilterBankToolStripMenuItem_Click(Nothing, Nothing)
                Try
                    RSSScaleBox.Text = XMLTag(s, "rssscale", False)
                Catch
                End Try
                Try
                    IntTimeBox.Text = XMLTag(s, "integrationtime", False)
                Catch
                End Try
                Try
                    ' gr is read before the label is refreshed, so the label shows either the
                    ' loaded value or the one kept on failure.
                    gr = XMLTag(s, "gainreduction", False)
                Catch
                End Try
                Try
                    GainReductionBox.Text = sprintf("Gain reduction (%d)", gr)
                Catch
                End Try
                Try
                    offset = CDbl(XMLTag(s, "offset", False))
                Catch
                End Try
                Try
                    OffsetLabel.Text = sprintf("%-3.1f", offset)
                Catch
                End Try
                Try
                    OffsetIncrementBox.Text = XMLTag(s, "offsetincrement", False)
                Catch
                End Try
                Try
                    StreamingDataPath = XMLTag(s, "streamingdatapath", False)
                Catch
                End Try
                Try
                    IntegrateDataPath = XMLTag(s, "integratedatapath", False)
                Catch
                End Try

                Try
                    FilterTapsPath = XMLTag(s, "filtertapspath", False)
                Catch
                End Try

                Try
                    SIDRetriesBox.SelectedIndex = XMLTag(s, "sidretries", False)
                Catch
                End Try

                Try
                    datapath = XMLTag(s, "observatorypath", False)
                    ' A new ObservatoryData replaces any existing one, and a failure here aborts
                    ' the whole load after the earlier settings have already been applied.
                    obs = New ObservatoryData(datapath, "ObservatoryLast.obs")
                Catch
                    Throw New ApplicationException("SDRPlay2RSS.loadconfig - observatory path")
                End Try
                Try
                    StrDataSinkBox.SelectedIndex = XMLTag(s, "strdatasinkbox", False)
                Catch
                End Try
                Try
                    IntDataSinkBox.SelectedIndex = XMLTag(s, "intdatasinkbox", False)
                Catch
                End Try

                Try
                    LogScaleMenuItem.Checked = XMLTag(s, "logscale", False)
                Catch
                    LogScaleMenuItem.Checked = False
                End Try
                ' The integrate and streaming log-scale items are kept identical, and the same
                ' pairing is kept for windowing below.
                StreamLogScaleMenuItem.Checked = LogScaleMenuItem.Checked

                Try
                    WindowFunctionMenuItem.Checked = XMLTag(s, "windowfunction", False)
                Catch
                    WindowFunctionMenuItem.Checked = False
                End Try
                StreamWindowingMenuItem.Checked = WindowFunctionMenuItem.Checked

                Try
                    GRLinkCheckBox.Checked = XMLTag(s, "GRLink", False)
                Catch
                    GRLinkCheckBox.Checked = False
                End Try

                Try
                    devconfig.backgroundsubtraction = XMLTag(s, "backgroundaverageenable", False)
                    BackgroundSubtractionToolStripMenuItem.Checked = devconfig.backgroundsubtraction
                Catch
                End Try

                Try
                    ' The value goes through CSng first, so text such as "10.0" is accepted. CInt
                    ' then rounds, so "12.5" gives 12 by banker's rounding.
                    backgroundaveragecount = CInt(CSng(XMLTag(s, "backgroundaveragecount", False)))
                    BackgroundCountMenuItem.Text = sprintf("Background average %d", backgroundaveragecount)
                Catch

                End Try

                Try
                    Streamingrecordtime = CSng(XMLTag(s, "streamingrecordtime", False))
                    StreamingRecordTimeToolStripMenuItem.Text = sprintf("Streaming record time %4.2f s", Streamingrecordtime)
                Catch
                End Try

                Try
                    Integraterecordtime = CSng(XMLTag(s, "integraterecordtime", False))
                    IntegrateRecordTimeToolStripMenuItem.Text = sprintf("Integrate record time %4.2f s", Integraterecordtime)
                Catch
                End Try

                Try
                    AntennaASelect.Checked = XMLTag(s, "AntennaA", False)
                Catch
                End Try
                Try
                    AntennaBSelect.Checked = XMLTag(s, "AntennaB", False)
                Catch
                End Try
                Try
                    AntennaHiZSelect.Checked = XMLTag(s, "AntennaHiZ", False)
                Catch
                End Try

                Try
                    SwitchedAntennaCheckBox.Checked = XMLTag(s, "SwitchedAntenna", False)
                    ' In switched-antenna mode the three manual antenna choices are disabled, as
                    ' SwitchedAntennaCheckBox_Click also does.
                    AntennaASelect.Enabled = Not SwitchedAntennaCheckBox.Checked
                    AntennaBSelect.Enabled = Not SwitchedAntennaCheckBox.Checked
                    AntennaHiZSelect.Enabled = Not SwitchedAntennaCheckBox.Checked
                Catch
                End Try

                Try
                    ' These three tags share one Try, so a failure on the DAB notch tag leaves the
                    ' broadcast notch and LNA settings unchanged.
                    RSP1aDabNotchToolStripMenuItem.Checked = XMLTag(s, "rsp1adab", True)
                    RSP1aBcastNotchToolStripMenuItem.Checked = XMLTag(s, "rsp1abcast", True)
                    LNA_CB.Checked = XMLTag(s, "lna", True)
                Catch
                End Try

                StatusText.Text = "Configuration loaded."
                ' The title bar shows the form's type name and the loaded file name.
                Me.Text = sprintf("%s - %s", Me.GetType().Name, My.Computer.FileSystem.GetName(filename))
                Return filename
            End If
            Return filelast
        End If
        StatusText.Text = "Acquisition must be closed to load a configuration."
        Return filelast
    End Function

    ''' <summary>
    ''' Writes one tagged line per setting, using the same tag names loadconfig reads, and
    ''' overwrites the target file as ASCII. An empty name opens a save dialog, and cancelling it
    ''' returns filelast without writing anything.
    ''' </summary>
    Public Function saveconfig(Optional filename As String = Nothing) As String
        If String.IsNullOrEmpty(filename) Then
            Dim savedialog As New SaveFileDialog
            savedialog.CheckFileExists = True
            savedialog.Filter = "config files|*.config"
            savedialog.Title = "Save configuration"
            savedialog.CheckFileExists = False
            savedialog.AddExtension = True
            savedialog.ShowDialog()
            filename = savedialog.FileName
        End If
        If Not String.IsNullOrEmpty(filename) Then
            Dim s As String = ""
            s += XMLEnclose(CenterFrequencyBox.Text, "centerfrequency") + vbCrLf
            s += XMLEnclose(RFBandwidthBox.SelectedIndex.ToString(), "rfbandwidth") + vbCrLf
            s += XMLEnclose(SampleRateBox.Text, "samplerate") + vbCrLf
            s += XMLEnclose(FrameSizeBox1.SelectedIndex.ToString(), "framesize") + vbCrLf
            s += XMLEnclose(IntTimeBox.Text, "integrationtime") + vbCrLf
            s += XMLEnclose(RecordRangeBox.Text, "recordrange") + vbCrLf

            ' Written as it is checked, not inverted. The inversion happens only in loadconfig.
            s += XMLEnclose(PolyphaseFilterBankToolStripMenuItem.Checked.ToString(), "filterbank") + vbCrLf
            s += XMLEnclose(gr.ToString(), "gainreduction") + vbCrLf
            s += XMLEnclose(RSSScaleBox.Text, "rssscale") + vbCrLf
            s += XMLEnclose(offset.ToString(), "offset") + vbCrLf
            s += XMLEnclose(OffsetIncrementBox.Text, "offsetincrement") + vbCrLf
            s += XMLEnclose(devconfig.backgroundsubtraction.ToString(), "backgroundaverageenable") + vbCrLf
            s += XMLEnclose(backgroundaveragecount.ToString(), "backgroundaveragecount") + vbCrLf
            s += XMLEnclose(Streamingrecordtime.ToString(), "streamingrecordtime") + vbCrLf

            s += XMLEnclose(Integraterecordtime.ToString(), "integraterecordtime") + vbCrLf
            s += XMLEnclose(StreamingDataPath, "streamingdatapath") + vbCrLf
            s += XMLEnclose(IntegrateDataPath, "integratedatapath") + vbCrLf
            s += XMLEnclose(FilterTapsPath, "filtertapspath") + vbCrLf
            ' Relies on obs having been created in Load, because it reads obs.path directly.
            s += XMLEnclose(obs.path, "observatorypath") + vbCrLf

            s += XMLEnclose(StrDataSinkBox.SelectedIndex.ToString(), "strdatasinkbox") + vbCrLf
            s += XMLEnclose(IntDataSinkBox.SelectedIndex.ToString(), "intdatasinkbox") + vbCrLf

            s += XMLEnclose(LogScaleMenuItem.Checked.ToString(), "logscale") + vbCrLf
            s += XMLEnclose(WindowFunctionMenuItem.Checked.ToString(), "windowfunction") + vbCrLf

            s += XMLEnclose(AntennaASelect.Checked.ToString(), "AntennaA") + vbCrLf
            s += XMLEnclose(AntennaBSelect.Checked.ToString(), "AntennaB") + vbCrLf
            s += XMLEnclose(AntennaHiZSelect.Checked.ToString(), "AntennaHiZ") + vbCrLf
            s += XMLEnclose(SwitchedAntennaCheckBox.Checked, "SwitchedAntenna") + vbCrLf
            s += XMLEnclose(GRLinkCheckBox.Checked, "GRLink") + vbCrLf
            s += XMLEnclose(SIDRetriesBox.SelectedIndex.ToString(), "sidretries") + vbCrLf

            s += XMLEnclose(RSP1aDabNotchToolStripMenuItem.Checked.ToString(), "rsp1adab") + vbCrLf
            s += XMLEnclose(RSP1aBcastNotchToolStripMenuItem.Checked.ToString(), "rsp1abcast") + vbCrLf
            s += XMLEnclose(LNA_CB.Checked.ToString(), "lna") + vbCrLf

            My.Computer.FileSystem.WriteAllText(filename, s, False, System.Text.Encoding.ASCII)
            StatusText.Text = "Configuation saved."

            Me.Text = sprintf("%s - %s", Me.GetType().Name, My.Computer.FileSystem.GetName(filename))
            Return filename
        End If
        Return filelast
    End Function

    Private Sub LoadConfToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoadConfToolStripMenuItem.Click
        filelast = loadconfig(Nothing)
    End Sub

    Private Sub SaveConfToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveConfToolStripMenuItem.Click
        ' The first save has a Nothing filelast, which makes saveconfig open its dialog, so it
        ' behaves like Save As.
        filelast = saveconfig(filelast)
    End Sub

    Private Sub SaveAsMenuItem_Click(sender As Object, e As EventArgs) Handles SaveAsMenuItem.Click
        filelast = saveconfig(Nothing)
    End Sub

    Private Sub SDRPlay2RSS_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Save last configuration.
        saveconfig(My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CurrentDirectory, "ReceiverLast.config"))
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        ' Any acquisition should be ended before exiting.
        Do Until device Is Nothing OrElse devconfig.do_exit
            Thread.Sleep(100)
            Application.DoEvents()
        Loop
        Me.Close()
    End Sub

    Private Sub OffsetUpButton_Click(sender As Object, e As EventArgs) Handles OffsetUpButton.Click
        Try
            If device IsNot Nothing Then
                ' A non-numeric increment throws InvalidCastException, which is caught below and
                ' shown in the status bar without changing the offset.
                device.Offset += CType(OffsetIncrementBox.Text, Double)
                OffsetLabel.Text = sprintf("%-5.3f", device.Offset)
            Else
                offset += CType(OffsetIncrementBox.Text, Double)
                OffsetLabel.Text = sprintf("%-5.3f", offset)
            End If


        Catch ex As InvalidCastException

            StatusText.Text = Me.GetType().Name + ".OffsetUpButton_click - " + ex.Message
        End Try

    End Sub

    Private Sub OffsetDownButton_Click(sender As Object, e As EventArgs) Handles OffsetDownButton.Click
        Try
            If device IsNot Nothing Then
                device.Offset -= CType(OffsetIncrementBox.Text, Double)
                OffsetLabel.Text = sprintf("%-5.3f", device.Offset)
            Else
                offset -= CType(OffsetIncrementBox.Text, Double)
                OffsetLabel.Text = sprintf("%-5.3f", offset)
            End If

        Catch ex As InvalidCastException

            StatusText.Text = Me.GetType().Name + ".OffsetDownButton_click - " + ex.Message
        End Try
    End Sub

    ' Change the RSS scale.
    Private Sub RSSScaleBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles RSSScaleBox.KeyPress
        ' Acts only on Enter and only while a device is open. Otherwise the typed text simply
        ' waits in the box until acquire reads it at start.
        If e.KeyChar = ChrW(Keys.Return) Then
            If device IsNot Nothing Then
                Dim v As Double = CType(RSSScaleBox.Text, Double)
                If GRLinkCheckBox.Checked Then
                    ' Adjust offset, gain reduction point remain the same.
                    device.Offset *= (device.RSSScale / v)
                    OffsetLabel.Text = sprintf("%-5.3f", device.Offset)
                End If
                device.RSSScale = v
                RSSScaleBox.Text = sprintf("%5.3f", device.RSSScale)
            End If
        End If
    End Sub

    Private Sub BackgroundCountMenuItem_Click(sender As Object, e As EventArgs) Handles BackgroundCountMenuItem.Click
        Dim reply As String = InputBox("Background average count", "Integrate", backgroundaveragecount.ToString())
        If reply <> "" Then
            ' The reply is converted through Single and stored in an Integer field, so a
            ' fractional reply is rounded.
            backgroundaveragecount = CType(reply, Single)
            BackgroundCountMenuItem.Text = sprintf("Background average %d", backgroundaveragecount)
            If device IsNot Nothing Then
                device.backgroundaveragecount = backgroundaveragecount
            End If

        End If

    End Sub

    Private Sub StreamingRecordTimeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StreamingRecordTimeToolStripMenuItem.Click
        Dim reply As String = InputBox("StreamingRecordTime", "Streaming", Streamingrecordtime.ToString())
        If reply <> "" Then
            Streamingrecordtime = CType(reply, Single)
            StreamingRecordTimeToolStripMenuItem.Text = sprintf("Streaming record time %4.2f s", Streamingrecordtime)
            If device IsNot Nothing Then
                ' Converts seconds into the count the device expects, here the record time ×
                ' SampleRate / N rounded by CLng. For example, 10 s with SampleRate 2,000,000 and
                ' N 1,000 gives 20,000.
                device.StreamingDuration = CLng(Streamingrecordtime * device.SampleRate / device.N)
            End If
        End If
    End Sub

    Private Sub StreamingDataPathToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StreamingDataPathToolStripMenuItem.Click
        Dim s As New System.Windows.Forms.FolderBrowserDialog
        s.SelectedPath = StreamingDataPath
        s.Description = "Path for streaming data"
        s.ShowDialog()
        StreamingDataPath = s.SelectedPath
    End Sub
    Private Sub IntegrateDataPathToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim s As New System.Windows.Forms.FolderBrowserDialog
        s.SelectedPath = IntegrateDataPath
        s.Description = "Path for integrated data"
        s.ShowDialog()
        IntegrateDataPath = s.SelectedPath
    End Sub

    Private Sub IntegrateRecordTimeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IntegrateRecordTimeToolStripMenuItem.Click
        Dim reply As String = InputBox("IntegrateRecordTime", "Integrate", Integraterecordtime.ToString())
        If reply <> "" Then
            Integraterecordtime = CType(reply, Single)
            IntegrateRecordTimeToolStripMenuItem.Text = sprintf("Integrate record time %4.2f s", Integraterecordtime)
            If device IsNot Nothing Then
                ' The integrate record time is applied to the same device.StreamingDuration that
                ' the streaming record time sets, using the same conversion.
                device.StreamingDuration = CLng(Integraterecordtime * device.SampleRate / device.N)
            End If
        End If
    End Sub

    Private Sub FilterTapsPathToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FilterTapsPathToolStripMenuItem.Click
        Dim s As New System.Windows.Forms.FolderBrowserDialog
        s.SelectedPath = FilterTapsPath
        s.Description = "Path for filter taps"
        s.ShowDialog()
        FilterTapsPath = s.SelectedPath
    End Sub

    Private Sub BackgroundSubtractionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BackgroundSubtractionToolStripMenuItem.Click
        BackgroundSubtractionToolStripMenuItem.Checked = Not BackgroundSubtractionToolStripMenuItem.Checked
        devconfig.backgroundsubtraction = BackgroundSubtractionToolStripMenuItem.Checked
        ' The BgRefresh item, which starts the timed background pause, is shown only while
        ' background subtraction is enabled.
        BgRefresh.Visible = devconfig.backgroundsubtraction
    End Sub

    Private Sub PolyphaseFilterBankToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PolyphaseFilterBankToolStripMenuItem.Click
        PolyphaseFilterBankToolStripMenuItem.Checked = Not PolyphaseFilterBankToolStripMenuItem.Checked
        devconfig.pfb = PolyphaseFilterBankToolStripMenuItem.Checked
        ' The polyphase filter bank and the window function are mutually exclusive: turning the
        ' filter bank on clears the window function, while turning it off leaves the window
        ' function as it is.
        WindowFunctionMenuItem.Checked = WindowFunctionMenuItem.Checked And Not devconfig.pfb
        If device IsNot Nothing Then
            device.winflag = WindowFunctionMenuItem.Checked
        End If

    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Dim ai As ApplicationServices.AssemblyInfo = My.Application.Info
        Dim text As String
        text = ai.ProductName + "   " + ai.Version.ToString
        text += vbCrLf + ai.CompanyName
        text += vbCrLf + ai.Description
        text += vbCrLf + sprintf("Mirics API version %4.2f", mirVersion())
        MsgBox(text, MsgBoxStyle.OkOnly, Me.GetType().Name)
    End Sub

    Private Sub RFBandwidthBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles RFBandwidthBox.SelectedIndexChanged
        Dim rfs As Double
        ' Maps the bandwidth index to a record range in MHz. For example, index 3 gives "1.536",
        ' and an index outside 0 to 7 leaves rfs at 0 and shows "0.000".
        Select Case RFBandwidthBox.SelectedIndex
            Case 0
                rfs = 0.2
            Case 1
                rfs = 0.3
            Case 2
                rfs = 0.6
            Case 3
                rfs = 1.536
            Case 4
                rfs = 5.0
            Case 5
                rfs = 6.0
            Case 6
                rfs = 7.0
            Case 7
                rfs = 8.0
        End Select
        RecordRangeBox.Text = sprintf("%5.3f", rfs)
    End Sub

    Private Sub IntegrateDataPathMenuItem_Click(sender As Object, e As EventArgs) Handles IntegrateDataPathMenuItem.Click
        Dim s As New System.Windows.Forms.FolderBrowserDialog
        s.SelectedPath = IntegrateDataPath
        s.Description = "Path for integrate data"
        s.ShowDialog()
        IntegrateDataPath = s.SelectedPath
    End Sub

    Private Sub ObservatoryInfoMenuItem_Click(sender As Object, e As EventArgs) Handles ObservatoryInfoMenuItem.Click
        ' Update the observatory description and location, only if no file writing is active.
        If Not streamingbusy AndAlso Not integratebusy Then
            obs.updateinfo()
        Else
            StatusText.Text = "ObservatoryInfo - acquisition in progress."
        End If
    End Sub

    Private Sub ObservatoryPathMenuItem_Click(sender As Object, e As EventArgs) Handles ObservatoryPathMenuItem.Click
        ' Change the data directory, only if no file writing is active.
        If Not streamingbusy AndAlso Not integratebusy Then
            obs.newpath(Nothing)
        Else
            StatusText.Text = "ObservatoryPath - acquisition in progress."
        End If
    End Sub

    ''' <summary>
    ''' Creates the observatory data on first use. Afterwards it switches and reloads it only when a
    ''' non-empty path differs from the current one, so repeating the same path does nothing.
    ''' </summary>
    Public Sub UpdateObservatoryData(path As String)
        If obs Is Nothing Then
            obs = New ObservatoryData(path, "ObservatoryLast.obs")
        Else
            If Not String.IsNullOrEmpty(path) AndAlso path <> obs.path Then
                obs.path = path
                obs.loadconfig(Nothing)
            End If
        End If
    End Sub

    Private Sub LogScaleMenuItem_Click(sender As Object, e As EventArgs) Handles LogScaleMenuItem.Click
        LogScaleMenuItem.Checked = Not LogScaleMenuItem.Checked
        StreamLogScaleMenuItem.Checked = LogScaleMenuItem.Checked
        If device IsNot Nothing Then
            device.LogScale = LogScaleMenuItem.Checked
        End If
    End Sub

    Private Sub StreamLogScaleMenuItem_Click(sender As Object, e As EventArgs) Handles StreamLogScaleMenuItem.Click
        StreamLogScaleMenuItem.Checked = Not StreamLogScaleMenuItem.Checked
        LogScaleMenuItem.Checked = StreamLogScaleMenuItem.Checked
        If device IsNot Nothing Then
            device.LogScale = StreamLogScaleMenuItem.Checked
        End If
    End Sub

    Private Sub WindowFunctionMenuItem_Click(sender As Object, e As EventArgs) Handles WindowFunctionMenuItem.Click
        WindowFunctionMenuItem.Checked = Not WindowFunctionMenuItem.Checked
        StreamWindowingMenuItem.Checked = WindowFunctionMenuItem.Checked
        If device IsNot Nothing Then
            device.winflag = WindowFunctionMenuItem.Checked
        End If
        ' Mirrors PolyphaseFilterBankToolStripMenuItem_Click: turning windowing on clears the
        ' filter bank.
        devconfig.pfb = devconfig.pfb And Not WindowFunctionMenuItem.Checked
        PolyphaseFilterBankToolStripMenuItem.Checked = devconfig.pfb

    End Sub

    Private Sub StreamWindowingMenuItem_Click(sender As Object, e As EventArgs) Handles StreamWindowingMenuItem.Click
        StreamWindowingMenuItem.Checked = Not StreamWindowingMenuItem.Checked
        WindowFunctionMenuItem.Checked = StreamWindowingMenuItem.Checked
        If device IsNot Nothing Then
            device.winflag = StreamWindowingMenuItem.Checked
        End If
        devconfig.pfb = devconfig.pfb And Not StreamWindowingMenuItem.Checked
        PolyphaseFilterBankToolStripMenuItem.Checked = devconfig.pfb
    End Sub

    Delegate Sub changecontroltextdelegate(text As String)
    ' Ensure call from another thread is handled properly.
    Public Sub statustextcallback(s As String)
        If Me.InvokeRequired Then
            Me.Invoke(New changecontroltextdelegate(AddressOf statustextcallback), s)
        Else
            StatusText.Text = s
        End If
    End Sub

    Private Sub SDRPlay2RSS_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If runimmediate Then
            ' Runs here rather than in Load so the form is visible before the integration starts.
            IntegrateButton_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' A two-phase toggle driven by the static flag paused. The first call turns background
    ''' subtraction off and arms a single shot after the integration time. The timer callback runs
    ''' on a thread-pool thread; it restores the menu setting and disarms the timer. A second click
    ''' before the timer fires takes the restore branch at once.
    ''' </summary>
    Public Sub bgtimerhandler(x As Object)
        Static paused As Boolean = False

        If paused Then
            'Set the ON period, after which it will be off for a while
            devconfig.backgroundsubtraction = BackgroundSubtractionToolStripMenuItem.Checked
            ' Change(-1, -1) disarms the timer, ending the pause and restoring the user's menu
            ' choice.
            bgtimer.Change(-1, -1)
            paused = Not paused
        Else
            devconfig.backgroundsubtraction = False
            ' Arms a one-shot timer with no period, lasting the integration time in milliseconds.
            ' For example, IntTimeBox "2.5" gives 2500 ms.
            bgtimer.Change(CInt(1000 * CType(IntTimeBox.Text, Double)), -1)
            paused = Not paused
        End If
    End Sub

    Private Sub BgToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BgRefresh.Click
        bgtimerhandler(Me)
    End Sub

    Private Sub OnlineHelpMenuItem_Click(sender As Object, e As EventArgs) Handles OnlineHelpMenuItem.Click
        ' Style 6 opens the command window minimized without taking focus, and start hands the
        ' address to the default handler.
        Shell("cmd /c start http://docs.example/SDRPlay2RSS/doc/SDRPlay2RSS.html", 6)
    End Sub

    ' Support F1 for help.
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Select Case keyData
            Case Keys.F1
                Me.OnlineHelpMenuItem_Click(Nothing, Nothing)
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select

        ' Reached only for F1, and reports the key as handled so it goes no further.
        Return True
    End Function

    Private Sub SDRPlaylogMenuItem_Click(sender As Object, e As EventArgs) Handles SDRPlaylogMenuItem.Click
        ' Style 1 opens the log with normal focus through the file's associated program.
        Shell("cmd /c start SDRPlay.log", 1)
    End Sub

    Private Sub SDRPlay2RSSlogMenuItem_Click(sender As Object, e As EventArgs) Handles SDRPlay2RSSlogMenuItem.Click
        Shell("cmd /c start SDRPlay2RSS.log", 1)
    End Sub


    Private Sub BiasTCheckBox_Click(sender As Object, e As EventArgs) Handles BiasTCheckBox.Click
        ' Is stored in devconfig for the next device and also applied at once when one is open.
        devconfig.biasT = BiasTCheckBox.Checked
        If device IsNot Nothing Then
            device.BiasT = devconfig.biasT
        End If
    End Sub

    Private Sub AntennaASelect_Click(sender As Object, e As EventArgs) Handles AntennaASelect.Click
        ' Each antenna choice updates devconfig, which the next device is built from, and applies
        ' at once to an open device.
        devconfig.antennaSelect = SDRPlay.mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_A
        If device IsNot Nothing Then

            device.Antenna = devconfig.antennaSelect
        End If

    End Sub

    Private Sub AntennaBSelect_Click(sender As Object, e As EventArgs) Handles AntennaBSelect.Click
        devconfig.antennaSelect = SDRPlay.mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_B
        If device IsNot Nothing Then

            device.Antenna = devconfig.antennaSelect
        End If

    End Sub

    Private Sub AntennaHiZSelect_Click(sender As Object, e As EventArgs) Handles AntennaHiZSelect.Click
        devconfig.antennaSelect = SDRPlay.mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_HiZ
        If device IsNot Nothing Then
            device.Antenna = devconfig.antennaSelect
        End If

    End Sub

    Private Sub SwitchedAntennaCheckBox_Click(sender As Object, e As EventArgs) Handles SwitchedAntennaCheckBox.Click
        If device IsNot Nothing Then
            ' can't change state while in progress
            SwitchedAntennaCheckBox.Checked = Not SwitchedAntennaCheckBox.Checked
        Else
            Dim v As Boolean = Not SwitchedAntennaCheckBox.Checked
            AntennaASelect.Enabled = v
            AntennaBSelect.Enabled = v
            AntennaHiZSelect.Enabled = v
        End If
    End Sub

    Private Sub SwAntPauseTextBox_Click(sender As Object, e As EventArgs) Handles SwAntPauseTextBox.Click
        Dim reply As String = InputBox("Switched antenna pause in samples (x1000)", "Integrate", (swantpausesamples \ 1000).ToString())
        If reply <> "" Then
            ' The reply is taken in thousands, so "150" stores 150000. A non-integer reply throws,
            ' because nothing here catches it.
            swantpausesamples = CType(reply, Integer) * 1000
            SwAntPauseTextBox.Text = sprintf("Switched pause %s k", swantpausesamples \ 1000)
            If device IsNot Nothing Then
                device.switchedpausesamples = swantpausesamples
            End If
        End If
    End Sub

    Private Sub GRLinkCheckBox_Click(sender As Object, e As EventArgs) Handles GRLinkCheckBox.Click
        ' No action
    End Sub

    Private Sub RSP1aDabNotchToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RSP1aDabNotchToolStripMenuItem.Click
        devconfig.rsp1adabnotchEnable = RSP1aDabNotchToolStripMenuItem.Checked
        If device IsNot Nothing Then
            device.dabNotchFilter = devconfig.rsp1adabnotchEnable
        End If
    End Sub

    Private Sub RSP1aBcastNotchToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RSP1aBcastNotchToolStripMenuItem.Click
        devconfig.rsp1abroadcastnotchEnable = RSP1aBcastNotchToolStripMenuItem.Checked
        If device IsNot Nothing Then
            device.bcastNotchFilter = devconfig.rsp1abroadcastnotchEnable
        End If
    End Sub

    Private Sub LNA_CB_Click(sender As Object, e As EventArgs) Handles LNA_CB.Click
        ' A +1 step followed by a -1 step leaves gr where it was but resends it to an open device
        ' under the new LNA setting. With Link on and both steps accepted, RSSScale and Offset
        ' return to their earlier values.
        GainUpButton_Click(Nothing, Nothing)
        GainDownButton_Click(Nothing, Nothing)
    End Sub

    Private Sub GainUpButton_Click(sender As Object, e As EventArgs) Handles GainUpButton.Click
        changegain(1)
    End Sub

    Private Sub GainDownButton_Click(sender As Object, e As EventArgs) Handles GainDownButton.Click
        changegain(-1)
    End Sub

    ''' <summary>
    ''' A positive step in dB is more gain reduction, a negative one less. With a device open, gr
    ''' reads back what the receiver took; with Link, the display follows the gain by the rule of
    ''' RSSScaleBox_KeyPress.
    ''' </summary>
    Private Sub changegain(stepdb As Integer)
        ' Without a device, only the stored value changes and is shown, with no range check.
        gr += stepdb
        If device IsNot Nothing Then
            device.GainReduction(lnasetting()) = gr
            ' The scale and offset are adjusted only if the device accepted exactly the requested
            ' value, so a clamped request leaves them alone.
            If GRLinkCheckBox.Checked AndAlso device.GainReduction = gr Then
                ' Multiplying the scale and dividing the offset by the same factor keeps their
                ' product unchanged. For example, +1 dB gives scale × 1.259 and offset ÷ 1.259.
                device.RSSScale *= dB ^ stepdb
                device.Offset /= dB ^ stepdb
                RSSScaleBox.Text = sprintf("%5.3f", device.RSSScale)
                OffsetLabel.Text = sprintf("%-5.3f", device.Offset)
            End If
            gr = device.GainReduction
        End If
        GainReductionBox.Text = sprintf("Gain reduction (%d)", gr)
    End Sub

    Private Function lnasetting() As lnaoptions
        Return If(LNA_CB.Checked, lnaoptions.onsetting, lnaoptions.offsetting)
    End Function

    Private Sub IntegrateButton_Click(sender As Object, e As EventArgs) Handles IntegrateButton.Click
        If streamingbusy Then
            StatusText.Text = "Streaming in progress."
        ElseIf integratebusy Then
            ' The same button stops a run. A click while integratebusy is set raises do_exit, and
            ' acquire clears it again once the run ends.
            devconfig.do_exit = True
        Else
            integratebusy = True
            ' The sink list is indexed by IntDataSinkBox: 0 is RSS, 1 is SPS and 2 is SID.
            ' RecordRangeBox is in MHz and is multiplied up to Hz for the device.
            acquire(IntegrateButton, {DataSinkType.RSS, DataSinkType.SPS, DataSinkType.SID}(IntDataSinkBox.SelectedIndex), LogScaleMenuItem.Checked, WindowFunctionMenuItem.Checked, Integraterecordtime,
                    Sub() device.integrate(devconfig, CDbl(IntTimeBox.Text), CDbl(RecordRangeBox.Text) * MHz, IntegrateDataPath, FilterTapsPath, obs))
            integratebusy = False
        End If
    End Sub

    Private Sub StreamingButton_Click(sender As Object, e As EventArgs) Handles StreamingButton.Click
        If integratebusy Then
            StatusText.Text = "Integration in progress."
        ElseIf streamingbusy Then
            devconfig.do_exit = True
        Else
            streamingbusy = True
            ' Index 0 of StrDataSinkBox is SPS and index 1 is File, and streaming uses its own
            ' log-scale and windowing items.
            acquire(StreamingButton, {DataSinkType.SPS, DataSinkType.File}(StrDataSinkBox.SelectedIndex), StreamLogScaleMenuItem.Checked, StreamWindowingMenuItem.Checked, Streamingrecordtime,
                    Sub() device.stream(devconfig, CDbl(RecordRangeBox.Text) * MHz, StreamingDataPath, obs))
            streamingbusy = False
        End If
    End Sub

    ''' <summary>
    ''' Opens the receiver from the controls, sets on it what the form holds and runs the
    ''' acquisition with the button reading "Stop". An error shows in the status bar and goes to
    ''' SDRPlay2RSS.log; afterwards the device is closed and do_exit cleared for the next run.
    ''' </summary>
    Private Sub acquire(button As Button, sink As DataSinkType, logscale As Boolean, window As Boolean, recordtime As Double, acquisition As Action)
        Dim caption As String = button.Text
        Try
            ' The centre frequency and sample rate are entered in MHz and passed in Hz. The frame
            ' size is 2^(index + 3), so the default index 5 gives 256 and index 0 gives 8.
            device = New SDRPlay(CDbl(CenterFrequencyBox.Text) * MHz, CType(CInt(RFBandwidthBox.Text), mir_sdr_Bw_MHzT), CDbl(SampleRateBox.Text) * MHz,
                                 2 ^ (FrameSizeBox1.SelectedIndex + 3), devconfig, SwitchedAntennaCheckBox.Checked, AddressOf statustextcallback)
            ' Settings are copied onto the device before the button becomes "Stop". An exception
            ' here skips the acquisition but still goes through the Finally cleanup.
            device.GainReduction(lnasetting()) = gr
            device.Offset = offset
            device.RSSScale = CDbl(RSSScaleBox.Text)
            device.LogScale = logscale
            device.winflag = window
            device.backgroundaveragecount = backgroundaveragecount
            device.switchedpausesamples = swantpausesamples
            device.retries = SIDRetriesBox.SelectedIndex
            device.transThr = If(transCheckBox.Checked, SDRPlay.transThr2, SDRPlay.transOff)
            device.datasink = sink
            ' Uses the same conversion as the record-time menu handlers, now with the SampleRate
            ' and N of the new device.
            device.StreamingDuration = CLng(recordtime * device.SampleRate / device.N)
            button.Text = "Stop"
            acquisition()
        Catch ex As Exception
            StatusText.Text = ex.Message
            ' Appended as ASCII with a timestamp, to the log file that the SDRPlay2RSS log menu
            ' item opens.
            My.Computer.FileSystem.WriteAllText("SDRPlay2RSS.log", Now.ToString("yyyy-MM-dd HH:mm:ss ") & ex.Message & vbCrLf, True, System.Text.Encoding.ASCII)
        Finally
            ' Clearing device before do_exit means that once this returns, handlers again change
            ' only the stored values.
            device = Nothing
            button.Text = caption
            devconfig.do_exit = False
        End Try
    End Sub

    ''' <summary>
    ''' Enable or disable the transient excision algorithm.
    ''' Enabling works immediately.
    ''' </summary>
    Private Sub transCheckBox_Click(sender As Object, e As EventArgs) Handles transCheckBox.Click
        ' Without a device nothing happens here, because acquire reads transCheckBox when the next
        ' run starts.
        If device IsNot Nothing Then
            If transCheckBox.Checked Then
                device.transThr = SDRPlay.transThr2
            Else
                device.transThr = SDRPlay.transOff
            End If
        End If
    End Sub

    Private Shared kHz As Double = 1000.0
    ''' <summary>
    ''' Multiplies the MHz values entered in the text boxes into Hz for the device.
    ''' </summary>
    Private Shared MHz As Double = 1000000.0
End Class
