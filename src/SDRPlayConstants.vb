' Holds the enums, structures and constants that the SDRPlay class shares: mirrors of the mir_sdr
' API's status, bandwidth, IF, antenna and gain types, plus the rspConfig options and the hardware
' IDs that the constructor and setters branch on.
Partial Public Class SDRPlay
#Region "constants"

    ''' <summary>
    ''' Each value is a separate bit, so several reasons can be combined with Or.
    ''' </summary>
    Public Enum mir_sdr_ReasonForReinitT
        mir_sdr_CHANGE_NONE = 0
        mir_sdr_CHANGE_GR = 1
        mir_sdr_CHANGE_FS_FREQ = 2
        mir_sdr_CHANGE_RF_FREQ = 4
        mir_sdr_CHANGE_BW_TYPE = 8
        mir_sdr_CHANGE_IF_TYPE = 16
        mir_sdr_CHANGE_LO_MODE = 32
        mir_sdr_CHANGE_AM_PORT = 64
    End Enum

    ''' <summary>
    ''' Every Declare returns this type, and callers compare the result against mir_sdr_Success (0)
    ''' only.
    ''' </summary>
    Public Enum mir_sdr_ErrT
        mir_sdr_Success = 0
        mir_sdr_Fail = 1
        mir_sdr_InvalidParam = 2
        mir_sdr_OutOfRange = 3
        mir_sdr_GainUpdateError = 4
        mir_sdr_RfUpdateError = 5
        mir_sdr_FsUpdateError = 6
        mir_sdr_HwError = 7
        mir_sdr_AliasingError = 8
        mir_sdr_AlreadyInitialised = 9
        mir_sdr_NotInitialised = 10
        mir_sdr_NotEnabled = 11
        mir_sdr_HwVerError = 12
        mir_sdr_OutOfMemError = 13
    End Enum

    Public Enum mir_sdr_GainMessageIdT
        ''' <summary>
        ''' &amp;H80000000 is the Integer -2147483648, so the two later members are -2147483647 and
        ''' -2147483646.
        ''' </summary>
        mir_sdr_GAIN_MESSAGE_START_ID = &H80000000 'Event will not be flagged / Message Id = 0
        mir_sdr_ADC_OVERLOAD_DETECTED = 1 + mir_sdr_GAIN_MESSAGE_START_ID  'Event will be flagged / Message Id = 1
        mir_sdr_ADC_OVERLOAD_CORRECTED = 2 + mir_sdr_GAIN_MESSAGE_START_ID 'Event will be flagged / Message Id = 2

    End Enum

    Public Enum mir_sdr_BandT
        mir_sdr_BAND_AM_LO        'freq < 12MHz
        mir_sdr_BAND_AM_MID       '12MHz < freq < 30MHz
        mir_sdr_BAND_AM_HI        '30MHz < freq < 60MHz
        mir_sdr_BAND_VHF          '60MHz < freq < 250MHz
        mir_sdr_BAND_3            '250MHz < freq < 420MHz
        mir_sdr_BAND_X            '420MHz < freq < 1000MHz
        mir_sdr_BAND_4_5          '1000MHz < freq < 2000MHz
        mir_sdr_BAND_L            '2000MHz < freq
    End Enum

    Public Enum mir_sdr_RSPII_BandT
        mir_sdr_RSPII_BAND_UNKNOWN          'uninitialized
        mir_sdr_RSPII_BAND_AM_LO        'freq < 12MHz
        mir_sdr_RSPII_BAND_AM_MID       '12MHz < freq < 30MHz
        mir_sdr_RSPII_BAND_AM_HI        '30MHz < freq < 60MHz
        mir_sdr_RSPII_BAND_VHF          '60MHz < freq < 250MHz
        mir_sdr_RSPII_BAND_3            '250MHz < freq < 430MHz
        mir_sdr_RSPII_BAND_X_LO         '420MHz < freq < 1000MHz
        mir_sdr_RSPII_BAND_X_MID
        mir_sdr_RSPII_BAND_X_HI
        mir_sdr_RSPII_BAND_4_5          '1000MHz < freq < 2000MHz
        mir_sdr_RSPII_BAND_L            '2000MHz < freq
    End Enum

    ''' <summary>
    ''' Values are kHz: bandwidth() and the constructor's range check multiply them by 1000 to get
    ''' Hz.
    ''' </summary>
    Public Enum mir_sdr_Bw_MHzT
        mir_sdr_BW_0_200 = 200
        mir_sdr_BW_0_300 = 300
        mir_sdr_BW_0_600 = 600
        mir_sdr_BW_1_536 = 1536
        mir_sdr_BW_5_000 = 5000
        mir_sdr_BW_6_000 = 6000
        mir_sdr_BW_7_000 = 7000
        mir_sdr_BW_8_000 = 8000
    End Enum

    Public Enum mir_sdr_AgcControlT
        mir_sdr_AGC_DISABLE = 0
        mir_sdr_AGC_100HZ = 1
        mir_sdr_AGC_50HZ = 2
        mir_sdr_AGC_5HZ = 3
    End Enum

    ''' <summary>
    ''' Values are kHz; ifBW stays at mir_sdr_IF_Zero.
    ''' </summary>
    Public Enum mir_sdr_If_kHzT
        mir_sdr_IF_Zero = 0
        mir_sdr_IF_0_450 = 450
        mir_sdr_IF_1_620 = 1620
        mir_sdr_IF_2_048 = 2048
    End Enum

    Public Enum mir_sdr_LoModeT
        mir_sdr_LO_Undefined = 0
        mir_sdr_LO_Auto = 1
        mir_sdr_LO_120MHz = 2
        mir_sdr_LO_144MHz = 3
        mir_sdr_LO_168MHz = 4
    End Enum

    ''' <summary>
    ''' These values go straight to mir_sdr_RSPII_AntennaControl; the Antenna setter treats HiZ
    ''' separately.
    ''' </summary>
    Public Enum mir_sdr_RSPII_AntennaSelectT
        mir_sdr_RSPII_ANTENNA_A = 5
        mir_sdr_RSPII_ANTENNA_B = 6
        mir_sdr_RSPII_HiZ = 7
    End Enum

    ''' <summary>
    ''' The constructor applies mir_sdr_EXTENDED_MIN_GR through mir_sdr_RSP_SetGrLimits.
    ''' </summary>
    Public Enum mir_sdr_MinGainReductionT
        mir_sdr_EXTENDED_MIN_GR = 0
        mir_sdr_NORMAL_MIN_GR = 20
    End Enum

    Public Enum mir_sdr_TransferModeT
        mir_sdr_ISOCH = 0
        mir_sdr_BULK = 1
    End Enum

    Public Enum mir_sdr_SetGrModeT
        mir_sdr_USE_SET_GR = 0
        mir_sdr_USE_SET_GR_ALT_MODE = 1
        mir_sdr_USE_RSP_SET_GR = 2
    End Enum


    Public Enum mir_sdr_RSPDuo_TunerSelT
        mir_sdr_RSPDuo_Tuner_1 = 1
        mir_sdr_RSPDuo_Tuner_2 = 2
    End Enum
    ''' <summary>
    ''' Filled by mir_sdr_GetCurrentGain; the field order curr, max, min sets the layout the native
    ''' side writes into.
    ''' </summary>
    Public Structure mir_sdr_GainValuesT
        Public curr As Single
        Public max As Single
        Public min As Single
    End Structure

    Public Structure mir_sdr_DeviceT
        Public SerNo() As Char
        Public DevNm() As Char
        Public hwVer As Byte
        Public devAvail As Byte
    End Structure

    ''' <summary>
    ''' Matches the signature of FileSystem.WriteAllText, which errorlog is bound to.
    ''' </summary>
    Public Delegate Sub elog(ByVal file As String, ByVal text As String, ByVal append As Boolean, ByVal encoding As System.Text.Encoding)

    Public Enum mir_sdr_JavaReqT
        mir_sdr_GetFd
        mir_sdr_FreeFd
        mir_sdr_DevNotFound
        mir_sdr_DevRemoved
    End Enum


    ''' <summary>
    ''' rsp2notchEnable and rsp1abroadcastnotchEnable both feed bcastNotchFilter; rsp2notchEnable
    ''' only on an RSP2. biasT is also applied on RSP1A and RSPduo.
    ''' </summary>
    Public Structure rspConfig
        Public biasT As Boolean                        'RSPII option
        Public rsp2notchEnable As Boolean              'RSPII option
        Public rsp1adabnotchEnable As Boolean              'RSP1A option
        Public rsp1abroadcastnotchEnable As Boolean              'RSP1A option
        Public antennaSelect As mir_sdr_RSPII_AntennaSelectT
        ''' <summary>
        ''' integrate and stream check do_exit on every pass, and integrate rereads
        ''' backgroundsubtraction for every row; pfb selects k = 4.
        ''' </summary>
        Public do_exit As Boolean
        Public backgroundsubtraction As Boolean
        Public pfb As Boolean
    End Structure

    ''' <summary>
    ''' The RSP1A ID is 255, not the next number in sequence.
    ''' </summary>
    Public Enum HWVersions
        SDRPLAY_RSP1_ID = 1
        SDRPLAY_RSP1A_ID = 255
        SDRPLAY_RSP2_ID = 2
        SDRPLAY_RSPduo_ID = 3
        SDRPLAY_RSPdx_ID = 4
    End Enum
    ''' <summary>
    ''' Byte constants compared with hwver; SDRPLAY_RSPdx_ID has none, so every branch on hwver
    ''' treats that model as any other unlisted value.
    ''' </summary>
    Public Const hwRSP1_ID As Byte = HWVersions.SDRPLAY_RSP1_ID
    Public Const hwRSP2_ID As Byte = HWVersions.SDRPLAY_RSP2_ID
    Public Const hwRSP1A_ID As Byte = HWVersions.SDRPLAY_RSP1A_ID
    Public Const hwRSPduo_ID As Byte = HWVersions.SDRPLAY_RSPduo_ID

    ''' <summary>
    ''' reset is handled only by DCCorrection and IQCorrection; GainReduction passes 0 or 1 to LNA.
    ''' </summary>
    Public Enum EnableDisable
        disable = 0
        enable = 1
        reset = 2
    End Enum

#End Region
End Class
