' Enumerates receiver kinds as named constants, numbered from zero in the order listed.
Namespace RSS
Public Enum ReceiverType
    ICOMTuneMode
    RadioComPort
    FSX200
    FSX10bit
    FSX12bit
    FSX12bitSwitching
    SDR14
    RTLDongle
    RTLWideSpectrum
    DPS
    SDRPlay
    SingleReceiver
    DualReceiver
End Enum
End Namespace
