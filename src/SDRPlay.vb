''' <summary>
''' Drives a receiver through the mir_sdr API and turns its samples into spectra or raw captures.
''' The constructor opens a probe session to read hwver and applies the antenna, bias-tee and notch
''' options, which branch on it. It then closes that session, checks the rate and bandwidth against
''' that model's limits and opens again with the requested settings. integrate and stream pull
''' samples through readsamples, which refills from readpacket; readpacket passes each sample
''' through excise, whose delay lines and counters persist across packets until transPrint reports
''' and resets them. recordchannels and recordspan cut out the centred span for the sink chosen by
''' datasink, and both loops end with mir_sdr_Uninit.
''' </summary>
Public Class SDRPlay
    ''' <summary>
    ''' Each Declare binds an export of mir_sdr_api.dll and returns an mir_sdr_ErrT status, which
    ''' the callers below check and throw on, print, or ignore, case by case.
    ''' </summary>
    Declare Auto Function mir_sdr_SetGrAltMode Lib "mir_sdr_api.dll" (ByRef gRidx As Integer, ByVal LNAstate As Integer, ByRef gRdBsystem As Integer, ByVal grDbsystem As Integer, ByVal syncUpdate As Integer) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_ApiVersion Lib "mir_sdr_api.dll" (ByRef version As Single) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_DebugEnable Lib "mir_sdr_api.dll" (ByVal enable As UInt32) As mir_sdr_ErrT	  'functions to set parameters
    Declare Auto Function mir_sdr_GetHwVersion Lib "mir_sdr_api.dll" (ByRef ver As Byte) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_AmPortSelect Lib "mir_sdr_api.dll" (ByVal port As Integer) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_RSPII_BiasTControl Lib "mir_sdr_api.dll" (ByVal enable As UInt32) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_rsp1a_DabNotch Lib "mir_sdr_api.dll" (ByVal enable As UInt32) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_RSPII_RfNotchEnable Lib "mir_sdr_api.dll" (ByVal en As UInt32) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_rsp1a_BroadcastNotch Lib "mir_sdr_api.dll" (ByVal enable As UInt32) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_rsp1a_BiasT Lib "mir_sdr_api.dll" (ByVal enable As UInt32) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_RSPII_AntennaControl Lib "mir_sdr_api.dll" (ByVal selectx As mir_sdr_RSPII_AntennaSelectT) As mir_sdr_ErrT

    Declare Auto Function mir_sdr_SetParam Lib "mir_sdr_api.dll" (ByVal ParameterId As Integer, ByVal value As Integer) As mir_sdr_ErrT   ' functions to set/retrieve parameters
    ''' <summary>
    ''' fsMHz and rfMHz are in MHz, which is why callers divide by MHz; samplesPerPacket is written
    ''' back by the API and later sizes the packet buffers in readpacket.
    ''' </summary>
    Declare Auto Function mir_sdr_Init Lib "mir_sdr_api.dll" (ByVal gRdB As Integer, ByVal fsMHz As Double, ByVal rfMHz As Double, ByVal bwType As mir_sdr_Bw_MHzT, _
                                                            ByVal ifType As mir_sdr_If_kHzT, ByRef samplesPerPacket As Integer) As mir_sdr_ErrT

    Declare Auto Function mir_sdr_SetDcMode Lib "mir_sdr_api.dll" (ByVal dcCal As DCOffsetCorrectionMode, ByVal speedup As EnableDisable) As mir_sdr_ErrT

    Declare Auto Function mir_sdr_SetDcTrackTime Lib "mir_sdr_api.dll" (ByVal trackTime As Integer) As mir_sdr_ErrT

    ''' <summary>
    ''' xi and xq must each hold samplesperpacket entries; readpacket allocates them at that length
    ''' before the first read.
    ''' </summary>
    Declare Auto Function mir_sdr_ReadPacket Lib "mir_sdr_api.dll" (ByVal xi() As Int16, ByVal xq() As Int16, ByRef firstSampleNum As UInt32, _
                                                                  ByRef grChanged As Integer, ByRef rfChanged As Integer, ByRef fsChanged As Integer) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_Uninit Lib "mir_sdr_api.dll" () As mir_sdr_ErrT

    Declare Auto Function mir_sdr_RSP_SetGrLimits Lib "mir_sdr_api.dll" (ByVal x As mir_sdr_MinGainReductionT) As mir_sdr_ErrT

    Declare Auto Function mir_sdr_SetGrParams Lib "mir_sdr_api.dll" (ByVal minimumGr As Integer, ByVal lnaGrThreshold As Integer) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_GetCurrentGain Lib "mir_sdr_api.dll" (ByRef gainVals As mir_sdr_GainValuesT) As mir_sdr_ErrT

    Declare Auto Function mir_sdr_SetPpm Lib "mir_sdr_api.dll" (ByVal ppm As Double) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_rspDuo_DabNotch Lib "mir_sdr_api.dll" (ByVal enable As Integer) As mir_sdr_ErrT							'refer to API notes for restrictions regarding this function
    Declare Auto Function mir_sdr_rspDuo_BroadcastNotch Lib "mir_sdr_api.dll" (ByVal enable As Integer) As mir_sdr_ErrT							'refer to API notes for restrictions regarding this function
    Declare Auto Function mir_sdr_rspDuo_BiasT Lib "mir_sdr_api.dll" (ByVal enable As Integer) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_rspDuo_Tuner1AmNotch Lib "mir_sdr_api.dll" (ByVal enable As Integer) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_rspDuo_TunerSel Lib "mir_sdr_api.dll" (ByVal sel As mir_sdr_RSPDuo_TunerSelT) As mir_sdr_ErrT
    ''' <summary>
    ''' GainReduction always calls this with absolute and immediate.
    ''' </summary>
    Declare Auto Function mir_sdr_SetGr Lib "mir_sdr_api.dll" (ByVal gRdb As Integer, ByVal abs As GRRelAbs, ByVal syncUpdate As GRUpdate) As mir_sdr_ErrT

    Public Enum GRRelAbs
        relative = 0
        absolute = 1
    End Enum

    Public Enum GRUpdate
        immediate = 0
        synchronous = 1
    End Enum


    ''' <summary>
    ''' The constructor selects oneshot through mir_sdr_SetDcMode.
    ''' </summary>
    Public Enum DCOffsetCorrectionMode
        staticmode = 0
        periodic6ms = 1
        periodic12ms = 2
        periodic24ms = 3
        oneshot = 4
        continuous = 5
    End Enum

    Public Sub transPrint()
        ' The triggered fraction counts a full transDuration per event, while the sample fraction
        ' uses transSamples, which also includes the transPre samples blanked before each trigger.
        ' An isolated event adds 128 + 512 = 640 to transSamples, so 2 events in 102400 samples
        ' give 1.0% triggered, 640 samples per trigger and 1.25% of samples blanked.
        If transEvents > 0 Then
            Console.WriteLine("Transient: triggered frac {0:F1}%, samples per trig {1:F1}, frac samp {2:f2}%", CDbl(100.0) * CDbl(transEvents * transDuration) / CDbl(transTotalSamples), CDbl(transSamples) / CDbl(transEvents), CDbl(100) * transSamples / transTotalSamples)
        Else
            Console.WriteLine("No transient events")
        End If
        ' The counters restart here, so each report covers only the samples seen since the
        ' previous transPrint.
        transEvents = 0
        transSamples = 0
        transTotalSamples = 0
    End Sub

    ''' <summary>
    ''' Closes the API session when the object is collected, on top of the mir_sdr_Uninit calls at
    ''' the end of integrate and stream.
    ''' </summary>
    Public Sub Finalize()
        mir_sdr_Uninit()
        MyBase.Finalize()
    End Sub

    Private windowflag As Boolean
    ''' <summary>
    ''' Number of complete rows averaged into the background before integrate starts subtracting it.
    ''' </summary>
    Public backgroundaveragecount As Integer = 10
    ''' <summary>
    ''' Frame count for stream; in integrate it also sets the rows per SPS file as StreamingDuration
    ''' \ M.
    ''' </summary>
    Public StreamingDuration As Int64 = 40000
    Private Const wordsize As RSS.ColorRes = RSS.ColorRes.fourteenbit
    Public frequency As Double
    Public rfBW As mir_sdr_Bw_MHzT
    Public SampleRate As Double
    ''' <summary>
    ''' Zero IF is passed to both Init calls in the constructor.
    ''' </summary>
    Public ifBW As mir_sdr_If_kHzT = mir_sdr_If_kHzT.mir_sdr_IF_Zero
    ''' <summary>
    ''' Frame and FFT length: df = SampleRate / N, and each frame takes 4 * N bytes.
    ''' </summary>
    Public N As Integer
    Private N2 As Integer
    Private spec As SpectralProcessing
    Public r As mir_sdr_ErrT
    ''' <summary>
    ''' Set by recordchannels to the first and last recorded bin, counted with the tuned frequency
    ''' at N \ 2.
    ''' </summary>
    Public recordindexstart As Integer
    Public recordindexend As Integer
    ''' <summary>
    ''' integrate sets this to 4 when cfg.pfb and 1 otherwise, passes it to SpectralProcessing and
    ''' never lets M fall below it.
    ''' </summary>
    Public k As Integer = 1
    ''' <summary>
    ''' Filled in by mir_sdr_Init; readsamples and readpacket treat it as the fixed packet length.
    ''' </summary>
    Public samplesperpacket As Integer
    Public datasink As DataSinkType
    ''' <summary>
    ''' Offset and RSSScale are handed to every spectrum setter of the RSS server and the SPS
    ''' writer.
    ''' </summary>
    Public Offset As Double = 0.1
    Public RSSScale As Double = 1.0
    Public TrigThreshold As Single = 0.0F
    Public statuscallback As changecontroltextdelegate
    Public hwver As Byte
    Private SwitchedAntennas As Boolean
    ''' <summary>
    ''' Samples read and discarded after each antenna switch in integrate, before the next frames
    ''' are kept.
    ''' </summary>
    Public switchedpausesamples As Integer = 150000
    ''' <summary>
    ''' Extra read attempts: readpacket tries retries + 1 times, so 1 gives two attempts.
    ''' </summary>
    Public retries As Integer = 1

    ''' <summary>
    ''' Trigger level for excise on |I| or |Q|; it starts at transThr2 (6144).
    ''' </summary>
    Public transThr As Short = transThr2
    Private transEvents As Int64 = 0
    Private transSamples As Int64 = 0
    Private transTotalSamples As Int64 = 0
    ''' <summary>
    ''' Delay lines for excise; the constructor fills each with transPre + 1 zeros, and excise keeps
    ''' that length by adding one entry and removing one per sample.
    ''' </summary>
    Private ififo As New Queue(Of Int16)(transPre)
    Private qfifo As New Queue(Of Int16)(transPre)

    Public Sub New(ByVal frequencyin As Double, ByVal bw As mir_sdr_Bw_MHzT, ByVal samplerateval As Double, ByVal framesize As Integer, ByRef devconfig As rspConfig, Optional ByVal switched As Boolean = False, Optional ByVal callback As changecontroltextdelegate = Nothing)

        ' The loop runs transPre + 1 times, so the first 129 samples excise outputs are these
        ' zeros.
        For i = 0 To transPre
            ififo.Enqueue(0)
            qfifo.Enqueue(0)
        Next

        SwitchedAntennas = switched

        Dim version As Single
        Dim z As mir_sdr_ErrT

        'get the API version
        z = mir_sdr_ApiVersion(version)
        Debug.Print("API version " & version.ToString)

        frequency = frequencyin
        rfBW = bw
        SampleRate = samplerateval
        statuscallback = callback

        ' Closes any session left open before the probe Init; a failure is only printed.
        r = mir_sdr_Uninit()
        If r <> mir_sdr_ErrT.mir_sdr_Success Then
            Debug.Print(sprintf("SDRPlay.constructor - mir_sdr_UInit error %s", r.ToString))
        End If


        N = framesize
        N2 = N << 1

        SampleRate = samplerateval

        'run once to determine the hwver then switch to the requested rate
        r = mir_sdr_Init(Me.GainReduction(lnaoptions.currentsetting), 5000000.0 / MHz, frequency / MHz, mir_sdr_Bw_MHzT.mir_sdr_BW_1_536, ifBW, samplesperpacket)
        If r <> mir_sdr_ErrT.mir_sdr_Success Then
            Debug.Print("mir_sdr_Init failed: " + r.ToString)
            Throw New ArgumentException(sprintf("SDRPlay.constructor - Failed to open SDRplay RSP device, %s.", r.ToString))
        End If


        ' Builds of the API without mir_sdr_GetHwVersion are treated as an RSP1. Other read
        ' errors throw and are not caught here.
        Try
            If mir_sdr_GetHwVersion(hwver) <> mir_sdr_ErrT.mir_sdr_Success Then Throw New ArgumentException("SDRPlay.constructor - error reading hardware version.")
            Debug.Print("hwver - " & mir_sdr_GetHwVersion(hwver).ToString + ": " & hwver.ToString)
        Catch ex As EntryPointNotFoundException
            hwver = hwRSP1_ID
        End Try
        Debug.Print(hwver)

        ' These setters act on the probe session and branch on hwver, so they must stay after the
        ' version read. On an RSP2 either notch option turns its notch on.
        Me.Antenna = devconfig.antennaSelect
        Me.BiasT = devconfig.biasT
        dabNotchFilter = devconfig.rsp1adabnotchEnable
        bcastNotchFilter = devconfig.rsp1abroadcastnotchEnable OrElse (hwver = hwRSP2_ID AndAlso devconfig.rsp2notchEnable)

        ' Closes the probe session; a failure here throws and stops construction.
        If mir_sdr_Uninit() <> mir_sdr_ErrT.mir_sdr_Success Then
            Throw New ArgumentException(sprintf("SDRPlay.constructor - mir_sdr_UInit error %s", r.ToString))
        End If

        ' GainMap must be newset before LNA is written, because on an RSP2 the LNA setter throws
        ' under any other map.
        Me.GainMap = GainMapSettings.newset
        Me.LNA = EnableDisable.disable

        r = mir_sdr_DebugEnable(1)
        If r <> mir_sdr_ErrT.mir_sdr_Success Then
            Throw New ArgumentException(sprintf("SDRPlay.constructor - mir_sdr_DebugEnable error %s", r.ToString))
        End If

        Debug.Print("antenna " & z.ToString & r.ToString)

        Dim minsr As Double
        Dim maxsr As Double

        ' A hwver matching none of these cases leaves minsr and maxsr at 0, so the check below
        ' throws for any positive rate.
        Select Case hwver
            Case hwRSP1_ID
                minsr = 1000000
                maxsr = 12000000
            Case hwRSP2_ID
                minsr = 2000000
                maxsr = 10660000
            Case hwRSP1A_ID, hwRSPduo_ID
                minsr = 2000000
                maxsr = 10000000
        End Select

        ' For example, 8 MHz passes on an RSP2 (2–10.66 MHz), but 12 MHz throws on an RSP1A (2–10
        ' MHz).
        If samplerateval < minsr OrElse samplerateval > maxsr Then
            Throw New ArgumentException(sprintf("SDRPlay.constructor - sample rate is out of range: %4.1f MHz (%4.1f MHz < fs < %4.1f MHz) hwver %d", samplerateval / MHz, minsr / MHz, maxsr / MHz, hwver))
        End If

        Debug.Print(minsr)
        Debug.Print(maxsr)

        'can't reinit the device before uninit
        'Do not change the sample rate and bandwidth while another parameter is being changed
        If (bw * 1000.0) > SampleRate Then
            Throw New ArgumentException("SDRPlay.constructor - bandwidth > sample rate")
        End If

        ' The second Init uses the requested rate and bandwidth and sets samplesperpacket again
        ' for the acquisition buffers.
        r = mir_sdr_Init(Me.GainReduction(lnaoptions.currentsetting), SampleRate / MHz, frequency / MHz, bw, Me.ifBW, samplesperpacket)
        If r <> mir_sdr_ErrT.mir_sdr_Success Then
            Throw New ArgumentException("SDRPlay.run - Failed to open SDRplay RSP device.")
        End If

        mir_sdr_RSP_SetGrLimits(mir_sdr_MinGainReductionT.mir_sdr_EXTENDED_MIN_GR)          'RSP2 lower GR
        mir_sdr_SetDcMode(DCOffsetCorrectionMode.oneshot, EnableDisable.disable)            'disable control DC offset decision (10-19-15)
        mir_sdr_SetDcTrackTime(63)

    End Sub

    ''' <summary>
    ''' Shared defaults for excise, applied to every instance: with transDuration 512 and transPre
    ''' 128, an isolated trigger blanks 640 samples.
    ''' </summary>
    Private Shared transThr1 As Short = 24576
    Public Shared transThr2 As Short = 6144
    Public Shared transOff As Short = 32767
    Private Shared transDuration As Integer = 512
    Private Shared transPre As Integer = 128

    Public dcc As EnableDisable = EnableDisable.disable
    Public iqc As EnableDisable = EnableDisable.disable
    Private gm As GainMapSettings = GainMapSettings.defaultset
    Private lnavar As EnableDisable
    ''' <summary>
    ''' gr is what both constructor Init calls receive through the GainReduction getter; lnasetting
    ''' starts as offsetting.
    ''' </summary>
    Private gr As Integer = 40
    Private lnasetting As lnaoptions = lnaoptions.offsetting
    ''' <summary>
    ''' On RSP2 and RSPduo a HiZ request is ignored and other values go to antenna control. An RSP1A
    ''' does nothing. Any other hwver takes HiZ as AM port 1, and otherwise selects port 0 plus the
    ''' requested antenna. integrate uses this setter to alternate between A and B.
    ''' </summary>
    Public WriteOnly Property Antenna As mir_sdr_RSPII_AntennaSelectT
        Set(ByVal value As mir_sdr_RSPII_AntennaSelectT)
            Select Case hwver
                Case hwRSP2_ID, hwRSPduo_ID
                    If value <> mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_HiZ Then
                        mir_sdr_RSPII_AntennaControl(value)
                    End If
                Case hwRSP1A_ID
                Case Else
                    If value = mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_HiZ Then
                        Debug.Print(mir_sdr_AmPortSelect(1).ToString)
                    Else
                        Debug.Print(mir_sdr_AmPortSelect(0).ToString)
                        Debug.Print(mir_sdr_RSPII_AntennaControl(value).ToString)
                    End If
            End Select
        End Set
    End Property


    Private dabvar As Boolean
    Private bcastvar As Boolean
    Private logfactor As Single

#Region "SetFunctions"
    ''' <summary>
    ''' enable and disable are stored in dcc and sent as the parameter value; reset sends 0 under
    ''' another parameter and leaves dcc as it was. Any error throws.
    ''' </summary>
    Public Property DCCorrection As EnableDisable
        Set(ByVal value As EnableDisable)
            Select Case value
                Case EnableDisable.disable, EnableDisable.enable
                    dcc = value
                    r = mir_sdr_SetParam(102, value)
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New ArgumentException(sprintf("%s.%s - error %s", Me.GetType.Name, "DCCorrection", r.ToString))
                Case EnableDisable.reset
                    r = mir_sdr_SetParam(104, 0)
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New ArgumentException(sprintf("%s.%s - error %s", Me.GetType.Name, "DCCorrection", r.ToString))
            End Select
        End Set
        Get
            Return dcc
        End Get
    End Property

    ''' <summary>
    ''' Follows the same pattern as DCCorrection, with its own parameter ids and iqc as the stored
    ''' value.
    ''' </summary>
    Public Property IQCorrection As EnableDisable
        Set(ByVal value As EnableDisable)
            Select Case value
                Case EnableDisable.disable, EnableDisable.enable
                    iqc = value
                    r = mir_sdr_SetParam(105, value)
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New ArgumentException(sprintf("%s.%s - error %s", Me.GetType.Name, "IQCorrection", r.ToString))
                Case EnableDisable.reset
                    r = mir_sdr_SetParam(106, 0)
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New ArgumentException(sprintf("%s.%s - error %s", Me.GetType.Name, "IQCorrection", r.ToString))
            End Select
        End Set
        Get
            Return iqc
        End Get
    End Property

    Public Enum GainMapSettings
        defaultset = 0
        newset = 1
    End Enum

    ''' <summary>
    ''' gm is updated before the call, so it holds the new value even when the call fails and
    ''' throws.
    ''' </summary>
    Public Property GainMap As GainMapSettings
        Set(ByVal value As GainMapSettings)
            gm = value
            r = mir_sdr_SetParam(201, value)
            If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New ArgumentException(sprintf("%s.%s - error %s", Me.GetType.Name, "GainMap", r.ToString))
        End Set
        Get
            Return gm
        End Get
    End Property

    ''' <summary>
    ''' Only RSP2, RSP1A and RSPduo get a call, each through its own export; other hwver values do
    ''' nothing.
    ''' </summary>
    Public WriteOnly Property BiasT As Boolean
        Set(ByVal value As Boolean)
            Select Case hwver
                Case hwRSP2_ID
                    If value Then mir_sdr_RSPII_BiasTControl(1) Else mir_sdr_RSPII_BiasTControl(0)
                Case hwRSP1A_ID
                    If value Then mir_sdr_rsp1a_BiasT(1) Else mir_sdr_rsp1a_BiasT(0)
                Case hwRSPduo_ID
                    If value Then mir_sdr_rspDuo_BiasT(1) Else mir_sdr_rspDuo_BiasT(0)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Acts only on an RSP2; on other models the value is dropped and lnavar keeps its old value.
    ''' lnavar is stored before the call, so a failed call still leaves it changed.
    ''' </summary>
    Public Property LNA As EnableDisable
        Set(ByVal value As EnableDisable)
            If hwver = hwRSP2_ID Then
                If Me.GainMap = GainMapSettings.newset Then
                    lnavar = value
                    r = mir_sdr_SetParam(202, value)
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New ArgumentException(sprintf("%s.%s - error %s", Me.GetType.Name, "LNA", r.ToString))
                Else
                    Throw New ArgumentException(sprintf("%s.%s - GainMap must be set to 'new'.", Me.GetType.Name, "LNA"))
                End If
            End If
        End Set
        Get
            Return lnavar
        End Get
    End Property

    ''' <summary>
    ''' On any error y stays zeroed, so after the printed message the property returns 0.
    ''' </summary>
    Public ReadOnly Property gain As Double
        Get
            Dim y As mir_sdr_GainValuesT
            Select Case mir_sdr_GetCurrentGain(y)
                Case mir_sdr_ErrT.mir_sdr_Success

                Case mir_sdr_ErrT.mir_sdr_NotInitialised
                    Debug.Print("SDRPlay.gain.get - API has not been initialized")
                Case mir_sdr_ErrT.mir_sdr_InvalidParam
                    Debug.Print("SDRPlay.gain.get - NULL pointers")
                Case mir_sdr_ErrT.mir_sdr_Fail
                    Debug.Print("SDRPlay.gain.get - Other failure mechanism (device not RSP1/2/1A)")
            End Select
            Return y.curr
        End Get
    End Property

    ''' <summary>
    ''' currentsetting means keep whatever lnasetting already holds.
    ''' </summary>
    Public Enum lnaoptions
        onsetting = 0
        offsetting = 1
        currentsetting = 2
    End Enum

    ''' <summary>
    ''' The setter updates gr and lnasetting, and sends the LNA state through LNA, only on success.
    ''' A failure is printed and swallowed, leaving gr at its old value. Passing currentsetting never
    ''' changes lnasetting.
    ''' </summary>
    Public Property GainReduction(Optional ByVal lna As lnaoptions = lnaoptions.currentsetting) As Integer
        Set(ByVal value As Integer)
            Dim errcode As mir_sdr_ErrT
            Dim actual As Integer
            Dim lnaval As Integer

            ' lnasetting only ever holds onsetting or offsetting, so lnaval is always set: 1 for
            ' on, 0 for off.
            Select Case lna
                Case lnaoptions.onsetting
                    lnaval = 1
                Case lnaoptions.offsetting
                    lnaval = 0
                Case lnaoptions.currentsetting
                    Select Case lnasetting
                        Case lnaoptions.onsetting
                            lnaval = 1
                        Case lnaoptions.offsetting
                            lnaval = 0
                    End Select
            End Select

            errcode = mir_sdr_SetGr(value, GRRelAbs.absolute, GRUpdate.immediate)

            If errcode <> mir_sdr_ErrT.mir_sdr_Success Then
                Debug.Print("SDRPlay.GainReduction - " + errcode.ToString)
                Select Case errcode
                    Case mir_sdr_ErrT.mir_sdr_NotInitialised
                    Case mir_sdr_ErrT.mir_sdr_GainUpdateError
                    Case mir_sdr_ErrT.mir_sdr_InvalidParam
                    Case mir_sdr_ErrT.mir_sdr_OutOfRange
                    Case mir_sdr_ErrT.mir_sdr_FsUpdateError
                    Case mir_sdr_ErrT.mir_sdr_RfUpdateError
                    Case mir_sdr_ErrT.mir_sdr_HwError
                    Case mir_sdr_ErrT.mir_sdr_AliasingError
                    Case mir_sdr_ErrT.mir_sdr_AlreadyInitialised
                    Case Else
                End Select
            Else
                Debug.Print("SDRPlay.GainReduction - before " & gr.ToString & " set " & value.ToString & " actual" & actual.ToString)
                gr = value
                ' gr is already updated here, so if the LNA setter throws on an RSP2, gr keeps the
                ' new value but lnasetting does not change.
                Me.LNA = lnaval
                Select Case lna
                    Case lnaoptions.offsetting, lnaoptions.onsetting
                        lnasetting = lna
                    Case Else
                End Select
            End If
        End Set
        Get
            ' Prints the device's reported gain but returns the cached gr, not a value read from
            ' the device.
            Dim y As mir_sdr_GainValuesT
            Debug.Print(mir_sdr_GetCurrentGain(y).ToString)
            Debug.Print(sprintf("current %4.1f, min %4.1f max %4.1f", y.curr, y.min, y.max))
            Return gr
        End Get
    End Property

    ''' <summary>
    ''' Converts the kHz enum value to Hz: mir_sdr_BW_1_536 gives 1,536,000.
    ''' </summary>
    Public Shared Function bandwidth(ByVal x As mir_sdr_Bw_MHzT) As Double
        Return x * 1000.0
    End Function

    ''' <summary>
    ''' The flag is forwarded to any existing spec; integrate and stream also copy it into each
    ''' SpectralProcessing they create.
    ''' </summary>
    Public Property winflag As Boolean
        Set(ByVal value As Boolean)
            windowflag = value
            If spec IsNot Nothing Then spec.WindowFlag = windowflag
        End Set
        Get
            Return windowflag
        End Get
    End Property

    ''' <summary>
    ''' Only mir_sdr_InvalidParam throws; any other status still returns v.
    ''' </summary>
    Public Shared Function mirVersion() As Single
        Dim z As mir_sdr_ErrT
        Dim v As Single
        z = mir_sdr_ApiVersion(v)
        If z = mir_sdr_ErrT.mir_sdr_InvalidParam Then Throw New ArgumentException("SDRPlay.mirVersion - error reading API version.")

        Return v
    End Function

    ''' <summary>
    ''' Only RSP1A and RSPduo take this option; on other models dabvar is left unchanged and the
    ''' getter keeps returning the old value.
    ''' </summary>
    Public Property dabNotchFilter As Boolean
        Set(ByVal value As Boolean)
            Select Case hwver
                Case hwRSP1A_ID
                    dabvar = value
                    If dabvar Then mir_sdr_rsp1a_DabNotch(1) Else mir_sdr_rsp1a_DabNotch(0)

                Case hwRSPduo_ID
                    dabvar = value
                    If dabvar Then mir_sdr_rspDuo_DabNotch(1) Else mir_sdr_rspDuo_DabNotch(0)

                Case Else
                    Debug.Print("SDRPlay.dabNotchFilter.Set - wrong h/w version")
            End Select
        End Set
        Get
            Return dabvar
        End Get
    End Property

    ''' <summary>
    ''' On an RSPduo the tuner 1 AM notch follows the broadcast notch, and on an RSP2 the RF notch
    ''' is used; other models only print a message.
    ''' </summary>
    Public Property bcastNotchFilter As Boolean
        Set(ByVal value As Boolean)
            Select Case hwver
                Case hwRSP1A_ID
                    bcastvar = value
                    If bcastvar Then mir_sdr_rsp1a_BroadcastNotch(1) Else mir_sdr_rsp1a_BroadcastNotch(0)
                Case hwRSPduo_ID
                    bcastvar = value
                    If bcastvar Then
                        mir_sdr_rspDuo_BroadcastNotch(1) : mir_sdr_rspDuo_Tuner1AmNotch(1)
                    Else
                        mir_sdr_rspDuo_BroadcastNotch(0) : mir_sdr_rspDuo_Tuner1AmNotch(0)
                    End If

                Case hwRSP2_ID
                    bcastvar = value
                    If bcastvar Then mir_sdr_RSPII_RfNotchEnable(1) Else mir_sdr_RSPII_RfNotchEnable(0)

                Case Else
                    Debug.Print("SDRPlay.bcastNotchFilter.Set - wrong h/w version")
            End Select

        End Set
        Get
            Return bcastvar
        End Get
    End Property

    Public LogScaleVal As Boolean
    ''' <summary>
    ''' logfactor is 0 until this setter runs, and recordspan multiplies every value by it. With
    ''' LogScale on, 30 dB becomes 0.03; with it off, power passes through unchanged.
    ''' </summary>
    Public Property LogScale As Boolean
        Set(ByVal value As Boolean)
            LogScaleVal = value
            If value Then
                logfactor = 0.001F
            Else
                logfactor = 1.0F
            End If
        End Set
        Get
            Return LogScaleVal
        End Get
    End Property

    Private Shared percent As Double = 100.0
    ''' <summary>
    ''' Divisor for converting Hz to MHz for Init and for messages.
    ''' </summary>
    Private Shared MHz As Double = 1000000.0

    ''' <summary>
    ''' Only an RSPduo acts on this; for other models the value is ignored.
    ''' </summary>
    Public WriteOnly Property TunerSelect As mir_sdr_RSPDuo_TunerSelT
        Set(ByVal value As mir_sdr_RSPDuo_TunerSelT)
            Select Case hwver
                Case hwRSPduo_ID
                    mir_sdr_rspDuo_TunerSel(value)

            End Select
        End Set
    End Property

    ''' <summary>
    ''' The result is only printed, never thrown; status codes not listed print nothing.
    ''' </summary>
    Public WriteOnly Property ClockPPM As Double

        Set(ByVal value As Double)
            Select Case mir_sdr_SetPpm(value)
                Case mir_sdr_ErrT.mir_sdr_Success
                    Debug.Print("SDRPlay.ClockPPM - set successfully")
                Case mir_sdr_ErrT.mir_sdr_RfUpdateError
                    Debug.Print("SDRPlay.ClockPPM - previous update not applied")
                Case mir_sdr_ErrT.mir_sdr_OutOfRange
                    Debug.Print("SDRPlay.ClockPPM - value outside allowed range")
                Case mir_sdr_ErrT.mir_sdr_HwError
                    Debug.Print("SDRPlay.ClockPPM - failed to access device")
            End Select
        End Set

    End Property

#End Region

#Region "Acquisition"
    ''' <summary>
    ''' xi and xq receive one packet, iq holds it interleaved after excision, packetpos is the next
    ''' unread sample in iq, and transBlank is the number of samples excise still has to blank.
    ''' </summary>
    Private xi(), xq(), iq() As Int16
    Private packetpos As Integer
    Private transBlank As Integer
    ''' <summary>
    ''' Appends a line to a file through WriteAllText, with the same argument order as elog.
    ''' </summary>
    Private errorlog As elog = AddressOf My.Computer.FileSystem.WriteAllText

    ''' <summary>
    ''' Integrates spectra of inttime seconds and sends them to the datasink until cfg.do_exit. It
    ''' runs on the UI thread: cfg is passed ByRef, so handlers run by DoEvents stop it and switch
    ''' background subtraction on the fly. span is the recorded range in Hz around frequency.
    ''' </summary>
    Public Sub integrate(ByRef cfg As rspConfig, ByVal inttime As Double, ByVal span As Double, ByVal datapath As String, ByVal tapspath As String, ByVal obs As ObservatoryData)
        ' With switched antennas a row holds channels for antenna A followed by channels for
        ' antenna B.
        Dim receivers As Integer = If(SwitchedAntennas, 2, 1)
        ' Bin width, for example 2,048,000 / 1024 = 2000 Hz.
        Dim df As Double = SampleRate / N
        Dim channels As Integer = recordchannels(span)
        Dim server As RSS.RSSServer = Nothing, writer As RSS.SPSWriter = Nothing, sidfile As SID = Nothing
        ' Four byte buffers and result arrays rotate through slot, matching the 4 given to
        ' SpectralProcessing, so a buffer is refilled only after three others have been handed in.
        Dim data(3)() As Byte, results(3)() As Double, row(receivers * channels - 1), sidrow(channels - 1), background() As Double
        Dim M, slot, count, bgcount, written As Integer
        Try
            k = If(cfg.pfb, 4, 1)
            spec = New SpectralProcessing(N, 4, inttime, k, 4, tapspath)
            spec.WindowFlag = winflag
            ' M frames make one spectrum: inttime 1 s, 2,048,000 Hz and N = 1024 give 2000 frames,
            ' that is 4 * 1024 * 2000 = 8,192,000 bytes per slot.
            M = Math.Max(k, CInt(inttime * SampleRate / N))
            obs.ds()
            Select Case datasink
                Case DataSinkType.RSS
                    server = New RSS.RSSServer(8888, channels, df, frequency, 0, If(SwitchedAntennas, RSS.ReceiverType.DualReceiver, RSS.ReceiverType.SingleReceiver), wordsize)
                    status("Waiting for RSS client on port 8888")
                    server.WaitForConnection(cfg.do_exit)
                Case DataSinkType.SPS
                    ' Rows per file come from StreamingDuration \ M, at least 1; for example 40000
                    ' \ 2000 = 20.
                    writer = New RSS.SPSWriter(Math.Max(1, CInt(StreamingDuration \ M)), channels, True, wordsize, receivers)
                    writer.freqcent = frequency
                    writer.freqspan = channels * df
                Case DataSinkType.SID
                    ' The frequency range is the tuned frequency plus bin offsets from N \ 2: N =
                    ' 1024 with 100 channels starts 50 bins (50 * df) below it.
                    sidfile = New SID(frequency + (recordindexstart - N \ 2) * df, frequency + (recordindexend - N \ 2) * df, channels, datapath, inttime, obs)
            End Select
            Do Until cfg.do_exit
                For a As Integer = 0 To receivers - 1
                    If SwitchedAntennas Then
                        Antenna = If(a = 0, mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_A, mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_B)
                        ' Passing Nothing discards the samples taken while the antenna settles,
                        ' without copying them.
                        readsamples(Nothing, 0, switchedpausesamples)
                    End If
                    ' Each slot is allocated on first use and reused afterwards, so M and N must
                    ' not change during the loop.
                    If data(slot) Is Nothing Then ReDim data(slot)(4 * N * M - 1) : ReDim results(slot)(N - 1)
                    readsamples(data(slot), 0, N * M)
                    Dim power() As Double = spec.run(data(slot), results(slot))
                    slot = (slot + 1) Mod 4
                    ' A pass where run returns Nothing adds nothing to the row and leaves count
                    ' unchanged.
                    If power Is Nothing Then Continue For
                    ' Results come back in the order they were handed in: A, B, A, B with switched
                    ' antennas, and a row goes out once it holds every receiver.
                    recordspan(power, row, (count Mod receivers) * channels)
                    ' sidrow comes from the first receiver only and is always in dB, whatever
                    ' LogScale is set to.
                    If count Mod receivers = 0 Then
                        For i As Integer = 0 To channels - 1
                            sidrow(i) = 10 * Math.Log10(power((recordindexstart + i + N \ 2) Mod N))
                        Next
                    End If
                    count += 1
                    ' Nothing is sent until the row holds a spectrum from every receiver.
                    If count Mod receivers <> 0 Then Continue For
                    ' The background is a running mean over the first backgroundaveragecount rows,
                    ' which are sent unsubtracted; for example, rows 2 and then 4 give 2 and then
                    ' 2 + (4 - 2) / 2 = 3. Turning subtraction off resets the average, and it is
                    ' rebuilt when subtraction is turned back on.
                    If Not cfg.backgroundsubtraction Then
                        bgcount = 0
                    ElseIf bgcount < backgroundaveragecount Then
                        If bgcount = 0 Then ReDim background(row.Length - 1)
                        bgcount += 1
                        For i As Integer = 0 To row.Length - 1
                            background(i) += (row(i) - background(i)) / bgcount
                        Next
                    Else
                        For i As Integer = 0 To row.Length - 1
                            row(i) -= background(i)
                        Next
                    End If
                    Select Case datasink
                        Case DataSinkType.RSS
                            server.spectrum(Offset, RSSScale) = row
                        Case DataSinkType.SPS
                            ' count equals receivers only for the first complete row, so dateobs
                            ' marks the start of the first file.
                            If count = receivers Then writer.dateobs = Now
                            writer.spectrum(Offset, RSSScale) = row
                            written += 1
                            ' Once naxis1 rows are written, the file is exported and a new one
                            ' begins, with dateobs set to the current time.
                            If written = writer.naxis1 Then
                                writer.dateend = Now
                                writer.export(obs.data, RSS.RSSBase.datafilename(datapath, writer.dateobs))
                                writer.dateobs = Now
                                written = 0
                            End If
                        Case DataSinkType.SID
                            sidfile.spectrum = sidrow
                    End Select
                    status(sprintf("Integrating: %d spectra", count \ receivers))
                Next
                ' DoEvents lets UI handlers change cfg, which is passed ByRef, so do_exit and
                ' backgroundsubtraction are read fresh on every pass.
                Application.DoEvents()
                ' bgr turns background subtraction off for one integration time only: catch it here.
                If Not cfg.backgroundsubtraction Then bgcount = 0
            Loop
        Finally
            ' Runs on exit and on any exception, so the sinks are closed, transient statistics are
            ' printed and the API session is closed in every case.
            If spec IsNot Nothing Then spec.close()
            If server IsNot Nothing Then server.stopall()
            If writer IsNot Nothing Then writer.close()
            transPrint()
            mir_sdr_Uninit()
        End Try
    End Sub

    ''' <summary>
    ''' Takes StreamingDuration frames of N samples, or fewer when cfg.do_exit is set, and then
    ''' writes them raw (File) or as one spectrum per frame (SPS).
    ''' </summary>
    Public Sub stream(ByRef cfg As rspConfig, ByVal span As Double, ByVal datapath As String, ByVal obs As ObservatoryData)
        Dim starttime As Date = Now
        Dim framebytes As Integer = 4 * N
        ' Every frame is held in memory until the loop ends: 40000 frames of 1024 samples take
        ' 163,840,000 bytes.
        Dim data(StreamingDuration * framebytes - 1) As Byte
        Dim taken As Long
        Try
            Do While taken < StreamingDuration AndAlso Not cfg.do_exit
                readsamples(data, taken * framebytes, N)
                taken += 1
                ' True each time the sample count crosses a multiple of 262144; with N = 1024 that
                ' is every 256 frames.
                If (taken * N) Mod 262144 < N Then
                    status(sprintf("Streaming: %d\p", CInt(100 * taken \ StreamingDuration)))
                    Application.DoEvents()
                End If
            Loop
            Select Case datasink
                Case DataSinkType.File
                    Using f As New IO.FileStream(RSS.RSSBase.datafilename(datapath, starttime, ".dat"), IO.FileMode.Create)
                        ' Only the frames actually taken are written, which is fewer than
                        ' StreamingDuration after an early exit.
                        f.Write(data, 0, taken * framebytes)
                    End Using
                Case DataSinkType.SPS
                    Dim df As Double = SampleRate / N
                    Dim channels As Integer = recordchannels(span)
                    Dim writer As New RSS.SPSWriter(taken, channels, False, wordsize)
                    Dim frame(framebytes - 1) As Byte, power(N - 1), row(channels - 1) As Double
                    writer.freqcent = frequency
                    writer.freqspan = channels * df
                    writer.dateobs = starttime
                    writer.dateend = Now
                    ' One slot: run hands back the result of this very call, once its worker is done.
                    spec = New SpectralProcessing(N, 1, N / SampleRate)
                    spec.WindowFlag = winflag
                    For f As Integer = 0 To taken - 1
                        Buffer.BlockCopy(data, f * framebytes, frame, 0, framebytes)
                        ' A single receiver, so each frame's span fills row from index 0.
                        recordspan(spec.run(frame, power), row, 0)
                        writer.spectrum(Offset, RSSScale) = row
                    Next
                    obs.ds()
                    writer.export(obs.data, RSS.RSSBase.datafilename(datapath, starttime))
            End Select
            status(sprintf("Streamed %d frames", taken))
        Finally
            If spec IsNot Nothing Then spec.close()
            transPrint()
            mir_sdr_Uninit()
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no callback was supplied.
    ''' </summary>
    Private Sub status(ByVal s As String)
        If statuscallback IsNot Nothing Then statuscallback(s)
    End Sub

    ''' <summary>
    ''' The channels of SampleRate / N that span Hz cover, at least 1 and at most N, centred on the
    ''' tuned frequency; sets recordindexstart and recordindexend to them.
    ''' </summary>
    Private Function recordchannels(ByVal span As Double) As Integer
        ' For example, span 100 kHz with df = 2000 Hz and N = 1024 gives 50 channels, start 512 -
        ' 25 = 487 and end 536. CInt rounds the bin count.
        recordchannels = Math.Min(N, Math.Max(1, CInt(span / (SampleRate / N))))
        recordindexstart = N \ 2 - recordchannels \ 2
        recordindexend = recordindexstart + recordchannels - 1
    End Function

    ''' <summary>
    ''' Copies the record span of an FFT-ordered power spectrum into row from index start, shifted
    ''' so that the tuned frequency sits at N \ 2, in dB when LogScale, times logfactor.
    ''' </summary>
    Private Sub recordspan(ByVal power() As Double, ByVal row() As Double, ByVal start As Integer)
        ' (j + N \ 2) Mod N maps a centred index back to FFT order: j = 512 reads bin 0 (DC), and
        ' j = 0 reads bin 512.
        For j As Integer = recordindexstart To recordindexend
            Dim p As Double = power((j + N \ 2) Mod N)
            row(start + j - recordindexstart) = logfactor * If(LogScaleVal, 10 * Math.Log10(p), p)
        Next
    End Sub

    ''' <summary>
    ''' Puts count samples into data from byte offset start as interleaved Int16 I, Q, 4 bytes a
    ''' sample; data Nothing drops them. Packets don't align with frames, so the rest of a packet
    ''' is kept for the next call.
    ''' </summary>
    Private Sub readsamples(ByVal data() As Byte, ByVal start As Long, ByVal count As Integer)
        Do While count > 0
            ' The first call finds xi Nothing and reads the first packet; after that a new packet
            ' is read only when the current one is used up.
            If xi Is Nothing OrElse packetpos >= samplesperpacket Then readpacket()
            ' When a request straddles packets, for example 1000 samples with 300 left, 300 are
            ' copied and the other 700 come from the next packet.
            Dim m As Integer = Math.Min(count, samplesperpacket - packetpos)
            ' iq holds two Int16 values per sample, so sample offsets become byte offsets by
            ' multiplying by 4.
            If data IsNot Nothing Then Buffer.BlockCopy(iq, 4 * packetpos, data, start, 4 * m)
            packetpos += m
            start += 4 * m
            count -= m
        Loop
    End Sub

    ''' <summary>
    ''' Reads one packet, retrying a failed read up to retries times, and passes it through
    ''' transient excision into iq.
    ''' </summary>
    Private Sub readpacket()
        Dim first As UInt32, grchanged, rfchanged, fschanged As Integer
        ' The buffers are sized once from samplesperpacket, which mir_sdr_Init has already set.
        If xi Is Nothing Then ReDim xi(samplesperpacket - 1) : ReDim xq(samplesperpacket - 1) : ReDim iq(2 * samplesperpacket - 1)
        For attempt As Integer = 0 To retries
            r = mir_sdr_ReadPacket(xi, xq, first, grchanged, rfchanged, fschanged)
            If r = mir_sdr_ErrT.mir_sdr_Success Then Exit For
        Next
        If r <> mir_sdr_ErrT.mir_sdr_Success Then
            Dim message As String = sprintf("SDRPlay.readpacket - mir_sdr_ReadPacket error %s after %d retries.", r.ToString, retries)
            ' The timestamped line is appended to SDRPlay.log before the exception leaves through
            ' the Finally block of integrate or stream.
            errorlog("SDRPlay.log", Now.ToString("yyyy-MM-dd HH:mm:ss ") & message & vbCrLf, True, System.Text.Encoding.ASCII)
            Throw New ApplicationException(message)
        End If
        ' excise rewrites xi(j) and xq(j) in place with the delayed output, so iq lags the input
        ' by transPre + 1 samples, and that delay carries over across packets.
        For j As Integer = 0 To samplesperpacket - 1
            excise(xi(j), xq(j))
            iq(2 * j) = xi(j)
            iq(2 * j + 1) = xq(j)
        Next
        packetpos = 0
    End Sub

    ''' <summary>
    ''' Delays each sample by transPre + 1 through ififo and qfifo. A sample whose |I| or |Q|
    ''' exceeds transThr starts an event that blanks the transPre samples before it and
    ''' transDuration samples from it on; a trigger while the blanking lasts extends it.
    ''' </summary>
    Private Sub excise(ByRef i As Int16, ByRef q As Int16)
        transTotalSamples += 1
        ' Widening to Integer keeps Math.Abs from overflowing on -32768.
        If Math.Abs(CInt(i)) > transThr OrElse Math.Abs(CInt(q)) > transThr Then
            ' A new event is counted only when no blanking is running.
            If transBlank = 0 Then
                transEvents += 1
                transSamples += transPre
                ' The oldest sample, next to leave, is kept, and the transPre queued samples
                ' behind it, which came just before the trigger, are replaced with zeros; this
                ' keeps the queue at transPre + 1 entries.
                Dim oldesti As Int16 = ififo.Dequeue, oldestq As Int16 = qfifo.Dequeue
                ififo.Clear() : qfifo.Clear()
                ififo.Enqueue(oldesti) : qfifo.Enqueue(oldestq)
                For n As Integer = 1 To transPre
                    ififo.Enqueue(0) : qfifo.Enqueue(0)
                Next
            End If
            ' Any trigger restarts the countdown, so blanking lasts transDuration samples after
            ' the last trigger.
            transBlank = transDuration
        End If
        ' The triggering sample itself is the first of the transDuration blanked samples.
        If transBlank > 0 Then
            i = 0 : q = 0
            transBlank -= 1
            transSamples += 1
        End If
        ' Adding before removing keeps each delay line at transPre + 1 entries, so the output is
        ' the sample from transPre + 1 calls earlier.
        ififo.Enqueue(i) : qfifo.Enqueue(q)
        i = ififo.Dequeue : q = qfifo.Dequeue
    End Sub
#End Region

End Class
