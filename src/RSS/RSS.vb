' Declares enumerations for receiver kinds, colour-resolution codes and output bit widths; each
' RSSOutputBits value equals its bit count.
Namespace RSS
Public Enum ReceiverType As Integer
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

Public Enum ColorRes As Integer
    bipolar = 0
    twelvebit = 1
    tenbit = 4
End Enum

Public Enum RSSOutputBits As Integer
    twelvebit = 12
    fourteenbit = 14
End Enum
End Namespace
