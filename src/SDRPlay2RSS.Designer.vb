<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SDRPlay2RSS
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SDRPlay2RSS))
        Me.SampleRateBox = New System.Windows.Forms.TextBox()
        Me.StreamingButton = New System.Windows.Forms.Button()
        Me.CenterFrequencyBox = New System.Windows.Forms.TextBox()
        Me.RFBandwidthBox = New System.Windows.Forms.ComboBox()
        Me.IntTimeBox = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.RecordRangeBox = New System.Windows.Forms.TextBox()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadConfToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveConfToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveAsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.ObservatoryPathMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ObservatoryInfoMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.BiasTCheckBox = New System.Windows.Forms.ToolStripMenuItem()
        Me.RSP1aDabNotchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RSP1aBcastNotchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LNA_CB = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.transCheckBox = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StreamToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StreamingDataPathToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StreamingRecordTimeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TriggerThresholdMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.StreamWindowingMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.StreamLogScaleMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IntegrateMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IntegrateDataPathMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IntegrateRecordTimeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.BackgroundCountMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BackgroundSubtractionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.FilterTapsPathToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PolyphaseFilterBankToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.WindowFunctionMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.SIDRetriesBox = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.LogScaleMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.SwitchedAntennaCheckBox = New System.Windows.Forms.ToolStripMenuItem()
        Me.SwAntPauseTextBox = New System.Windows.Forms.ToolStripMenuItem()
        Me.BgRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OnlineHelpMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.SDRPlaylogMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SDRPlay2RSSlogMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GainUpButton = New System.Windows.Forms.Button()
        Me.GainDownButton = New System.Windows.Forms.Button()
        Me.OffsetIncrementBox = New System.Windows.Forms.TextBox()
        Me.OffsetUpButton = New System.Windows.Forms.Button()
        Me.OffsetDownButton = New System.Windows.Forms.Button()
        Me.FrameSizeBox1 = New System.Windows.Forms.ComboBox()
        Me.RSSScaleBox = New System.Windows.Forms.TextBox()
        Me.OffsetLabel = New System.Windows.Forms.Label()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.StatusText = New System.Windows.Forms.ToolStripStatusLabel()
        Me.GainReductionBox = New System.Windows.Forms.GroupBox()
        Me.GRLinkCheckBox = New System.Windows.Forms.CheckBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.StrDataSinkBox = New System.Windows.Forms.ComboBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.IntDataSinkBox = New System.Windows.Forms.ComboBox()
        Me.IntegrateButton = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.AntennaHiZSelect = New System.Windows.Forms.RadioButton()
        Me.AntennaBSelect = New System.Windows.Forms.RadioButton()
        Me.AntennaASelect = New System.Windows.Forms.RadioButton()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.GainReductionBox.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'SampleRateBox
        '
        Me.SampleRateBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SampleRateBox.Location = New System.Drawing.Point(374, 138)
        Me.SampleRateBox.Name = "SampleRateBox"
        Me.SampleRateBox.Size = New System.Drawing.Size(38, 20)
        Me.SampleRateBox.TabIndex = 1
        Me.SampleRateBox.Text = "12.0"
        Me.SampleRateBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.SampleRateBox, "1-12-MHz ( RSP1), 2-10 MHz (RSP2).")
        '
        'StreamingButton
        '
        Me.StreamingButton.Location = New System.Drawing.Point(84, 4)
        Me.StreamingButton.Name = "StreamingButton"
        Me.StreamingButton.Size = New System.Drawing.Size(60, 22)
        Me.StreamingButton.TabIndex = 2
        Me.StreamingButton.Text = "Stream"
        Me.ToolTip1.SetToolTip(Me.StreamingButton, "Streaming to disk without integration.")
        Me.StreamingButton.UseVisualStyleBackColor = True
        '
        'CenterFrequencyBox
        '
        Me.CenterFrequencyBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CenterFrequencyBox.Location = New System.Drawing.Point(167, 128)
        Me.CenterFrequencyBox.Name = "CenterFrequencyBox"
        Me.CenterFrequencyBox.Size = New System.Drawing.Size(40, 20)
        Me.CenterFrequencyBox.TabIndex = 4
        Me.CenterFrequencyBox.TabStop = False
        Me.CenterFrequencyBox.Text = "27.0"
        Me.CenterFrequencyBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.CenterFrequencyBox, "Center frequency")
        '
        'RFBandwidthBox
        '
        Me.RFBandwidthBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RFBandwidthBox.FormattingEnabled = True
        Me.RFBandwidthBox.Items.AddRange(New Object() {"200", "300", "600", "1536", "5000", "6000", "7000", "8000"})
        Me.RFBandwidthBox.Location = New System.Drawing.Point(238, 128)
        Me.RFBandwidthBox.Name = "RFBandwidthBox"
        Me.RFBandwidthBox.Size = New System.Drawing.Size(50, 21)
        Me.RFBandwidthBox.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.RFBandwidthBox, "Analog bandwidth (RSP1 & 2).")
        '
        'IntTimeBox
        '
        Me.IntTimeBox.Location = New System.Drawing.Point(489, 138)
        Me.IntTimeBox.Name = "IntTimeBox"
        Me.IntTimeBox.Size = New System.Drawing.Size(47, 20)
        Me.IntTimeBox.TabIndex = 17
        Me.IntTimeBox.Text = "0.15"
        Me.IntTimeBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(261, 40)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(63, 13)
        Me.Label7.TabIndex = 18
        Me.Label7.Text = "Span (MHz)"
        '
        'RecordRangeBox
        '
        Me.RecordRangeBox.Location = New System.Drawing.Point(330, 37)
        Me.RecordRangeBox.Name = "RecordRangeBox"
        Me.RecordRangeBox.Size = New System.Drawing.Size(60, 20)
        Me.RecordRangeBox.TabIndex = 19
        Me.RecordRangeBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.RecordRangeBox, "Frequency span to be recorded.")
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileMenuItem, Me.StreamToolStripMenuItem, Me.IntegrateMenuItem, Me.BgRefresh, Me.HelpMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(714, 24)
        Me.MenuStrip1.TabIndex = 22
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileMenuItem
        '
        Me.FileMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LoadConfToolStripMenuItem, Me.SaveConfToolStripMenuItem, Me.SaveAsMenuItem, Me.ToolStripSeparator4, Me.ObservatoryPathMenuItem, Me.ObservatoryInfoMenuItem, Me.ToolStripSeparator10, Me.BiasTCheckBox, Me.RSP1aDabNotchToolStripMenuItem, Me.RSP1aBcastNotchToolStripMenuItem, Me.LNA_CB, Me.ToolStripSeparator12, Me.transCheckBox, Me.ToolStripSeparator13, Me.ExitToolStripMenuItem})
        Me.FileMenuItem.Name = "FileMenuItem"
        Me.FileMenuItem.Size = New System.Drawing.Size(35, 20)
        Me.FileMenuItem.Text = "File"
        '
        'LoadConfToolStripMenuItem
        '
        Me.LoadConfToolStripMenuItem.Name = "LoadConfToolStripMenuItem"
        Me.LoadConfToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.LoadConfToolStripMenuItem.Text = "Load"
        Me.LoadConfToolStripMenuItem.ToolTipText = "Load a configuration file."
        '
        'SaveConfToolStripMenuItem
        '
        Me.SaveConfToolStripMenuItem.Name = "SaveConfToolStripMenuItem"
        Me.SaveConfToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.SaveConfToolStripMenuItem.Text = "Save"
        Me.SaveConfToolStripMenuItem.ToolTipText = "Save the configuration file."
        '
        'SaveAsMenuItem
        '
        Me.SaveAsMenuItem.Name = "SaveAsMenuItem"
        Me.SaveAsMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.SaveAsMenuItem.Text = "Save as"
        Me.SaveAsMenuItem.ToolTipText = "Save configuration to a new file."
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(157, 6)
        '
        'ObservatoryPathMenuItem
        '
        Me.ObservatoryPathMenuItem.Name = "ObservatoryPathMenuItem"
        Me.ObservatoryPathMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.ObservatoryPathMenuItem.Text = "Observatory path"
        '
        'ObservatoryInfoMenuItem
        '
        Me.ObservatoryInfoMenuItem.Name = "ObservatoryInfoMenuItem"
        Me.ObservatoryInfoMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.ObservatoryInfoMenuItem.Text = "Observatory"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(157, 6)
        '
        'BiasTCheckBox
        '
        Me.BiasTCheckBox.CheckOnClick = True
        Me.BiasTCheckBox.Name = "BiasTCheckBox"
        Me.BiasTCheckBox.Size = New System.Drawing.Size(160, 22)
        Me.BiasTCheckBox.Text = "Bias T"
        Me.BiasTCheckBox.ToolTipText = "Switch port-B bias T on/off"
        '
        'RSP1aDabNotchToolStripMenuItem
        '
        Me.RSP1aDabNotchToolStripMenuItem.CheckOnClick = True
        Me.RSP1aDabNotchToolStripMenuItem.Name = "RSP1aDabNotchToolStripMenuItem"
        Me.RSP1aDabNotchToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.RSP1aDabNotchToolStripMenuItem.Text = "DAB notch filter"
        '
        'RSP1aBcastNotchToolStripMenuItem
        '
        Me.RSP1aBcastNotchToolStripMenuItem.CheckOnClick = True
        Me.RSP1aBcastNotchToolStripMenuItem.Name = "RSP1aBcastNotchToolStripMenuItem"
        Me.RSP1aBcastNotchToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.RSP1aBcastNotchToolStripMenuItem.Text = "BCast notch filter"
        '
        'LNA_CB
        '
        Me.LNA_CB.CheckOnClick = True
        Me.LNA_CB.Name = "LNA_CB"
        Me.LNA_CB.Size = New System.Drawing.Size(160, 22)
        Me.LNA_CB.Text = "LNA"
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(157, 6)
        '
        'transCheckBox
        '
        Me.transCheckBox.CheckOnClick = True
        Me.transCheckBox.Name = "transCheckBox"
        Me.transCheckBox.Size = New System.Drawing.Size(160, 22)
        Me.transCheckBox.Text = "Transient excision"
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        Me.ToolStripSeparator13.Size = New System.Drawing.Size(157, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        Me.ExitToolStripMenuItem.ToolTipText = "Close the program."
        '
        'StreamToolStripMenuItem
        '
        Me.StreamToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StreamingDataPathToolStripMenuItem, Me.StreamingRecordTimeToolStripMenuItem, Me.TriggerThresholdMenuItem, Me.ToolStripSeparator6, Me.StreamWindowingMenuItem, Me.ToolStripSeparator7, Me.StreamLogScaleMenuItem})
        Me.StreamToolStripMenuItem.Name = "StreamToolStripMenuItem"
        Me.StreamToolStripMenuItem.Size = New System.Drawing.Size(53, 20)
        Me.StreamToolStripMenuItem.Text = "Stream"
        Me.StreamToolStripMenuItem.ToolTipText = "For streaming to disk."
        '
        'StreamingDataPathToolStripMenuItem
        '
        Me.StreamingDataPathToolStripMenuItem.Name = "StreamingDataPathToolStripMenuItem"
        Me.StreamingDataPathToolStripMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.StreamingDataPathToolStripMenuItem.Text = "Streaming data path"
        Me.StreamingDataPathToolStripMenuItem.ToolTipText = "Where streaming  data are put."
        '
        'StreamingRecordTimeToolStripMenuItem
        '
        Me.StreamingRecordTimeToolStripMenuItem.Name = "StreamingRecordTimeToolStripMenuItem"
        Me.StreamingRecordTimeToolStripMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.StreamingRecordTimeToolStripMenuItem.Text = "Streaming record time"
        Me.StreamingRecordTimeToolStripMenuItem.ToolTipText = "Duration of acquisition to a streaming file."
        '
        'TriggerThresholdMenuItem
        '
        Me.TriggerThresholdMenuItem.Enabled = False
        Me.TriggerThresholdMenuItem.Name = "TriggerThresholdMenuItem"
        Me.TriggerThresholdMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.TriggerThresholdMenuItem.Text = "Trigger threshold"
        Me.TriggerThresholdMenuItem.ToolTipText = "Ignore"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(176, 6)
        '
        'StreamWindowingMenuItem
        '
        Me.StreamWindowingMenuItem.Name = "StreamWindowingMenuItem"
        Me.StreamWindowingMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.StreamWindowingMenuItem.Text = "Windowing"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(176, 6)
        '
        'StreamLogScaleMenuItem
        '
        Me.StreamLogScaleMenuItem.Name = "StreamLogScaleMenuItem"
        Me.StreamLogScaleMenuItem.Size = New System.Drawing.Size(179, 22)
        Me.StreamLogScaleMenuItem.Text = "Log scale"
        '
        'IntegrateMenuItem
        '
        Me.IntegrateMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.IntegrateDataPathMenuItem, Me.IntegrateRecordTimeToolStripMenuItem, Me.ToolStripSeparator3, Me.BackgroundCountMenuItem, Me.BackgroundSubtractionToolStripMenuItem, Me.ToolStripSeparator2, Me.FilterTapsPathToolStripMenuItem, Me.PolyphaseFilterBankToolStripMenuItem, Me.WindowFunctionMenuItem, Me.ToolStripSeparator1, Me.SIDRetriesBox, Me.ToolStripSeparator5, Me.LogScaleMenuItem, Me.ToolStripSeparator11, Me.SwitchedAntennaCheckBox, Me.SwAntPauseTextBox})
        Me.IntegrateMenuItem.Name = "IntegrateMenuItem"
        Me.IntegrateMenuItem.Size = New System.Drawing.Size(65, 20)
        Me.IntegrateMenuItem.Text = "Integrate"
        '
        'IntegrateDataPathMenuItem
        '
        Me.IntegrateDataPathMenuItem.Name = "IntegrateDataPathMenuItem"
        Me.IntegrateDataPathMenuItem.Size = New System.Drawing.Size(187, 22)
        Me.IntegrateDataPathMenuItem.Text = "Integrate data path"
        Me.IntegrateDataPathMenuItem.ToolTipText = "Directory where spectrograms are saved"
        '
        'IntegrateRecordTimeToolStripMenuItem
        '
        Me.IntegrateRecordTimeToolStripMenuItem.Name = "IntegrateRecordTimeToolStripMenuItem"
        Me.IntegrateRecordTimeToolStripMenuItem.Size = New System.Drawing.Size(187, 22)
        Me.IntegrateRecordTimeToolStripMenuItem.Text = "Integrate record time"
        Me.IntegrateRecordTimeToolStripMenuItem.ToolTipText = "Sets circular buffer length"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(184, 6)
        '
        'BackgroundCountMenuItem
        '
        Me.BackgroundCountMenuItem.Name = "BackgroundCountMenuItem"
        Me.BackgroundCountMenuItem.Size = New System.Drawing.Size(187, 22)
        Me.BackgroundCountMenuItem.Text = "Background count"
        Me.BackgroundCountMenuItem.ToolTipText = "Count of spectra aveaged for bg subtraction."
        '
        'BackgroundSubtractionToolStripMenuItem
        '
        Me.BackgroundSubtractionToolStripMenuItem.Name = "BackgroundSubtractionToolStripMenuItem"
        Me.BackgroundSubtractionToolStripMenuItem.Size = New System.Drawing.Size(187, 22)
        Me.BackgroundSubtractionToolStripMenuItem.Text = "Background subtraction"
        Me.BackgroundSubtractionToolStripMenuItem.ToolTipText = "Enables background subtraction."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(184, 6)
        '
        'FilterTapsPathToolStripMenuItem
        '
        Me.FilterTapsPathToolStripMenuItem.Name = "FilterTapsPathToolStripMenuItem"
        Me.FilterTapsPathToolStripMenuItem.Size = New System.Drawing.Size(187, 22)
        Me.FilterTapsPathToolStripMenuItem.Text = "Filter taps path"
        Me.FilterTapsPathToolStripMenuItem.ToolTipText = "Path for PFB taps files."
        '
        'PolyphaseFilterBankToolStripMenuItem
        '
        Me.PolyphaseFilterBankToolStripMenuItem.Name = "PolyphaseFilterBankToolStripMenuItem"
        Me.PolyphaseFilterBankToolStripMenuItem.Size = New System.Drawing.Size(187, 22)
        Me.PolyphaseFilterBankToolStripMenuItem.Text = "Poly-phase filter bank"
        Me.PolyphaseFilterBankToolStripMenuItem.ToolTipText = "Enables poly-phase filter bank."
        '
        'WindowFunctionMenuItem
        '
        Me.WindowFunctionMenuItem.Name = "WindowFunctionMenuItem"
        Me.WindowFunctionMenuItem.Size = New System.Drawing.Size(187, 22)
        Me.WindowFunctionMenuItem.Text = "Windowing"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(184, 6)
        '
        'SIDRetriesBox
        '
        Me.SIDRetriesBox.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10"})
        Me.SIDRetriesBox.Name = "SIDRetriesBox"
        Me.SIDRetriesBox.Size = New System.Drawing.Size(75, 21)
        Me.SIDRetriesBox.Text = "Retries"
        Me.SIDRetriesBox.ToolTipText = "RSP read-data retries"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(184, 6)
        '
        'LogScaleMenuItem
        '
        Me.LogScaleMenuItem.Name = "LogScaleMenuItem"
        Me.LogScaleMenuItem.Size = New System.Drawing.Size(187, 22)
        Me.LogScaleMenuItem.Text = "Log scale"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(184, 6)
        '
        'SwitchedAntennaCheckBox
        '
        Me.SwitchedAntennaCheckBox.CheckOnClick = True
        Me.SwitchedAntennaCheckBox.Name = "SwitchedAntennaCheckBox"
        Me.SwitchedAntennaCheckBox.Size = New System.Drawing.Size(187, 22)
        Me.SwitchedAntennaCheckBox.Text = "Switched antennas"
        '
        'SwAntPauseTextBox
        '
        Me.SwAntPauseTextBox.Name = "SwAntPauseTextBox"
        Me.SwAntPauseTextBox.Size = New System.Drawing.Size(187, 22)
        Me.SwAntPauseTextBox.Text = "Pause interval"
        '
        'BgRefresh
        '
        Me.BgRefresh.Name = "BgRefresh"
        Me.BgRefresh.Size = New System.Drawing.Size(35, 20)
        Me.BgRefresh.Text = "bgr"
        Me.BgRefresh.ToolTipText = "Refresh background subtraction"
        Me.BgRefresh.Visible = False
        '
        'HelpMenuItem
        '
        Me.HelpMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OnlineHelpMenuItem, Me.ToolStripSeparator8, Me.AboutToolStripMenuItem, Me.ToolStripSeparator9, Me.SDRPlaylogMenuItem, Me.SDRPlay2RSSlogMenuItem})
        Me.HelpMenuItem.Name = "HelpMenuItem"
        Me.HelpMenuItem.Size = New System.Drawing.Size(40, 20)
        Me.HelpMenuItem.Text = "Help"
        '
        'OnlineHelpMenuItem
        '
        Me.OnlineHelpMenuItem.Name = "OnlineHelpMenuItem"
        Me.OnlineHelpMenuItem.Size = New System.Drawing.Size(157, 22)
        Me.OnlineHelpMenuItem.Text = "Online help  F1"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(154, 6)
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(157, 22)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(154, 6)
        '
        'SDRPlaylogMenuItem
        '
        Me.SDRPlaylogMenuItem.Name = "SDRPlaylogMenuItem"
        Me.SDRPlaylogMenuItem.Size = New System.Drawing.Size(157, 22)
        Me.SDRPlaylogMenuItem.Text = "SDRPlay.log"
        '
        'SDRPlay2RSSlogMenuItem
        '
        Me.SDRPlay2RSSlogMenuItem.Name = "SDRPlay2RSSlogMenuItem"
        Me.SDRPlay2RSSlogMenuItem.Size = New System.Drawing.Size(157, 22)
        Me.SDRPlay2RSSlogMenuItem.Text = "SDRPlay2RSS.log"
        '
        'GainUpButton
        '
        Me.GainUpButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GainUpButton.Location = New System.Drawing.Point(10, 18)
        Me.GainUpButton.Name = "GainUpButton"
        Me.GainUpButton.Size = New System.Drawing.Size(30, 22)
        Me.GainUpButton.TabIndex = 25
        Me.GainUpButton.Text = "U"
        Me.ToolTip1.SetToolTip(Me.GainUpButton, "More gain reduction")
        Me.GainUpButton.UseVisualStyleBackColor = True
        '
        'GainDownButton
        '
        Me.GainDownButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GainDownButton.Location = New System.Drawing.Point(54, 18)
        Me.GainDownButton.Name = "GainDownButton"
        Me.GainDownButton.Size = New System.Drawing.Size(30, 22)
        Me.GainDownButton.TabIndex = 26
        Me.GainDownButton.Text = "D"
        Me.ToolTip1.SetToolTip(Me.GainDownButton, "Less gain reduction")
        Me.GainDownButton.UseVisualStyleBackColor = True
        '
        'OffsetIncrementBox
        '
        Me.OffsetIncrementBox.Location = New System.Drawing.Point(553, 149)
        Me.OffsetIncrementBox.Name = "OffsetIncrementBox"
        Me.OffsetIncrementBox.Size = New System.Drawing.Size(37, 20)
        Me.OffsetIncrementBox.TabIndex = 30
        Me.OffsetIncrementBox.Text = "0.1"
        Me.OffsetIncrementBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.OffsetIncrementBox, "Offset increment for U/D buttons")
        '
        'OffsetUpButton
        '
        Me.OffsetUpButton.Location = New System.Drawing.Point(553, 173)
        Me.OffsetUpButton.Name = "OffsetUpButton"
        Me.OffsetUpButton.Size = New System.Drawing.Size(16, 21)
        Me.OffsetUpButton.TabIndex = 31
        Me.OffsetUpButton.Text = "U"
        Me.OffsetUpButton.UseVisualStyleBackColor = True
        '
        'OffsetDownButton
        '
        Me.OffsetDownButton.Location = New System.Drawing.Point(574, 173)
        Me.OffsetDownButton.Name = "OffsetDownButton"
        Me.OffsetDownButton.Size = New System.Drawing.Size(16, 21)
        Me.OffsetDownButton.TabIndex = 32
        Me.OffsetDownButton.Text = "D"
        Me.OffsetDownButton.UseVisualStyleBackColor = True
        '
        'FrameSizeBox1
        '
        Me.FrameSizeBox1.FormattingEnabled = True
        Me.FrameSizeBox1.Items.AddRange(New Object() {"2^3", "2^4", "2^5", "2^6", "2^7", "2^8", "2^9", "2^10", "2^11", "2^12", "2^13", "2^14", "2^15", "2^16", "2^17", "2^18", "2^19", "2^20"})
        Me.FrameSizeBox1.Location = New System.Drawing.Point(431, 138)
        Me.FrameSizeBox1.Name = "FrameSizeBox1"
        Me.FrameSizeBox1.Size = New System.Drawing.Size(46, 21)
        Me.FrameSizeBox1.TabIndex = 33
        Me.ToolTip1.SetToolTip(Me.FrameSizeBox1, "Fourier frame size in samples")
        '
        'RSSScaleBox
        '
        Me.RSSScaleBox.Location = New System.Drawing.Point(605, 154)
        Me.RSSScaleBox.Name = "RSSScaleBox"
        Me.RSSScaleBox.Size = New System.Drawing.Size(37, 20)
        Me.RSSScaleBox.TabIndex = 35
        Me.RSSScaleBox.Text = "1"
        Me.RSSScaleBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.RSSScaleBox, "Hit CR to register.")
        '
        'OffsetLabel
        '
        Me.OffsetLabel.AutoSize = True
        Me.OffsetLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OffsetLabel.Location = New System.Drawing.Point(554, 82)
        Me.OffsetLabel.Name = "OffsetLabel"
        Me.OffsetLabel.Size = New System.Drawing.Size(0, 13)
        Me.OffsetLabel.TabIndex = 36
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusText})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 198)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(714, 22)
        Me.StatusStrip1.TabIndex = 37
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'StatusText
        '
        Me.StatusText.Name = "StatusText"
        Me.StatusText.Size = New System.Drawing.Size(31, 17)
        Me.StatusText.Text = "temp"
        Me.StatusText.ToolTipText = "Caught exceptions (see logs)"
        '
        'GainReductionBox
        '
        Me.GainReductionBox.Controls.Add(Me.GRLinkCheckBox)
        Me.GainReductionBox.Controls.Add(Me.GainDownButton)
        Me.GainReductionBox.Controls.Add(Me.GainUpButton)
        Me.GainReductionBox.Location = New System.Drawing.Point(8, 146)
        Me.GainReductionBox.Name = "GainReductionBox"
        Me.GainReductionBox.Size = New System.Drawing.Size(142, 45)
        Me.GainReductionBox.TabIndex = 41
        Me.GainReductionBox.TabStop = False
        Me.GainReductionBox.Text = "Gain reduction"
        Me.ToolTip1.SetToolTip(Me.GainReductionBox, "Gain reduction setting (SDRPlay).")
        '
        'GRLinkCheckBox
        '
        Me.GRLinkCheckBox.AutoSize = True
        Me.GRLinkCheckBox.Location = New System.Drawing.Point(94, 21)
        Me.GRLinkCheckBox.Name = "GRLinkCheckBox"
        Me.GRLinkCheckBox.Size = New System.Drawing.Size(46, 17)
        Me.GRLinkCheckBox.TabIndex = 27
        Me.GRLinkCheckBox.Text = "Link"
        Me.ToolTip1.SetToolTip(Me.GRLinkCheckBox, "Link changes to gain and offset")
        Me.GRLinkCheckBox.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.StrDataSinkBox)
        Me.Panel1.Controls.Add(Me.StreamingButton)
        Me.Panel1.Location = New System.Drawing.Point(396, 30)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(150, 32)
        Me.Panel1.TabIndex = 42
        '
        'StrDataSinkBox
        '
        Me.StrDataSinkBox.FormattingEnabled = True
        Me.StrDataSinkBox.Items.AddRange(New Object() {"FD->SPS", "TD->file"})
        Me.StrDataSinkBox.Location = New System.Drawing.Point(7, 5)
        Me.StrDataSinkBox.Name = "StrDataSinkBox"
        Me.StrDataSinkBox.Size = New System.Drawing.Size(70, 21)
        Me.StrDataSinkBox.TabIndex = 45
        Me.ToolTip1.SetToolTip(Me.StrDataSinkBox, "'FD' means frequency domain, 'TD' means time domain.")
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.IntDataSinkBox)
        Me.Panel2.Controls.Add(Me.IntegrateButton)
        Me.Panel2.Location = New System.Drawing.Point(556, 30)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(150, 32)
        Me.Panel2.TabIndex = 43
        '
        'IntDataSinkBox
        '
        Me.IntDataSinkBox.FormattingEnabled = True
        Me.IntDataSinkBox.Items.AddRange(New Object() {"FD->RSS", "FD->SPS", "FD->SID"})
        Me.IntDataSinkBox.Location = New System.Drawing.Point(7, 5)
        Me.IntDataSinkBox.Name = "IntDataSinkBox"
        Me.IntDataSinkBox.Size = New System.Drawing.Size(70, 21)
        Me.IntDataSinkBox.TabIndex = 44
        Me.ToolTip1.SetToolTip(Me.IntDataSinkBox, "'FD' means frequency domain.")
        '
        'IntegrateButton
        '
        Me.IntegrateButton.Location = New System.Drawing.Point(84, 4)
        Me.IntegrateButton.Name = "IntegrateButton"
        Me.IntegrateButton.Size = New System.Drawing.Size(60, 22)
        Me.IntegrateButton.TabIndex = 15
        Me.IntegrateButton.Text = "Integrate"
        Me.ToolTip1.SetToolTip(Me.IntegrateButton, "Streaming to RSS or disk with integration.")
        Me.IntegrateButton.UseVisualStyleBackColor = True
        '
        'AntennaHiZSelect
        '
        Me.AntennaHiZSelect.AutoSize = True
        Me.AntennaHiZSelect.Location = New System.Drawing.Point(96, 8)
        Me.AntennaHiZSelect.Name = "AntennaHiZSelect"
        Me.AntennaHiZSelect.Size = New System.Drawing.Size(45, 17)
        Me.AntennaHiZSelect.TabIndex = 2
        Me.AntennaHiZSelect.Text = "Hi-Z"
        Me.ToolTip1.SetToolTip(Me.AntennaHiZSelect, "Set before starting")
        Me.AntennaHiZSelect.UseVisualStyleBackColor = True
        '
        'AntennaBSelect
        '
        Me.AntennaBSelect.AutoSize = True
        Me.AntennaBSelect.Location = New System.Drawing.Point(54, 8)
        Me.AntennaBSelect.Name = "AntennaBSelect"
        Me.AntennaBSelect.Size = New System.Drawing.Size(32, 17)
        Me.AntennaBSelect.TabIndex = 1
        Me.AntennaBSelect.Text = "B"
        Me.ToolTip1.SetToolTip(Me.AntennaBSelect, "Set on the fly")
        Me.AntennaBSelect.UseVisualStyleBackColor = True
        '
        'AntennaASelect
        '
        Me.AntennaASelect.AutoSize = True
        Me.AntennaASelect.Checked = True
        Me.AntennaASelect.Location = New System.Drawing.Point(11, 8)
        Me.AntennaASelect.Name = "AntennaASelect"
        Me.AntennaASelect.Size = New System.Drawing.Size(32, 17)
        Me.AntennaASelect.TabIndex = 0
        Me.AntennaASelect.TabStop = True
        Me.AntennaASelect.Text = "A"
        Me.ToolTip1.SetToolTip(Me.AntennaASelect, "Set on the fly")
        Me.AntennaASelect.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.AntennaHiZSelect)
        Me.Panel3.Controls.Add(Me.AntennaBSelect)
        Me.Panel3.Controls.Add(Me.AntennaASelect)
        Me.Panel3.Location = New System.Drawing.Point(96, 30)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(150, 32)
        Me.Panel3.TabIndex = 44
        '
        'SDRPlay2RSS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(714, 220)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.GainReductionBox)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.OffsetLabel)
        Me.Controls.Add(Me.FrameSizeBox1)
        Me.Controls.Add(Me.RSSScaleBox)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.RecordRangeBox)
        Me.Controls.Add(Me.OffsetDownButton)
        Me.Controls.Add(Me.OffsetUpButton)
        Me.Controls.Add(Me.CenterFrequencyBox)
        Me.Controls.Add(Me.SampleRateBox)
        Me.Controls.Add(Me.IntTimeBox)
        Me.Controls.Add(Me.RFBandwidthBox)
        Me.Controls.Add(Me.OffsetIncrementBox)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "SDRPlay2RSS"
        Me.Text = "SDRPlay RSP I & II"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.GainReductionBox.ResumeLayout(False)
        Me.GainReductionBox.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SampleRateBox As System.Windows.Forms.TextBox
    Friend WithEvents StreamingButton As System.Windows.Forms.Button
    Friend WithEvents CenterFrequencyBox As System.Windows.Forms.TextBox
    Friend WithEvents RFBandwidthBox As System.Windows.Forms.ComboBox
    Friend WithEvents IntTimeBox As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents RecordRangeBox As System.Windows.Forms.TextBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IntegrateMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadConfToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveConfToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GainUpButton As System.Windows.Forms.Button
    Friend WithEvents GainDownButton As System.Windows.Forms.Button
    Friend WithEvents OffsetIncrementBox As System.Windows.Forms.TextBox
    Friend WithEvents OffsetUpButton As System.Windows.Forms.Button
    Friend WithEvents OffsetDownButton As System.Windows.Forms.Button
    Friend WithEvents FrameSizeBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents RSSScaleBox As System.Windows.Forms.TextBox
    Friend WithEvents OffsetLabel As System.Windows.Forms.Label
    Friend WithEvents SaveAsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents StatusText As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StreamToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StreamingDataPathToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GainReductionBox As System.Windows.Forms.GroupBox
    Friend WithEvents BackgroundSubtractionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PolyphaseFilterBankToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StreamingRecordTimeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FilterTapsPathToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TriggerThresholdMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BackgroundCountMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IntegrateDataPathMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IntegrateRecordTimeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ObservatoryInfoMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ObservatoryPathMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents IntDataSinkBox As System.Windows.Forms.ComboBox
    Friend WithEvents StrDataSinkBox As System.Windows.Forms.ComboBox
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents LogScaleMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WindowFunctionMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StreamWindowingMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents StreamLogScaleMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents BgRefresh As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OnlineHelpMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SDRPlaylogMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SDRPlay2RSSlogMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents AntennaASelect As System.Windows.Forms.RadioButton
    Friend WithEvents AntennaHiZSelect As System.Windows.Forms.RadioButton
    Friend WithEvents AntennaBSelect As System.Windows.Forms.RadioButton
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BiasTCheckBox As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SwitchedAntennaCheckBox As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GRLinkCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents ToolStripSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SIDRetriesBox As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents IntegrateButton As System.Windows.Forms.Button
    Friend WithEvents SwAntPauseTextBox As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RSP1aDabNotchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RSP1aBcastNotchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LNA_CB As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents transCheckBox As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator13 As System.Windows.Forms.ToolStripSeparator

End Class
