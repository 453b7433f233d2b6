''' <summary>
''' Firmware kinds, from Unknown at 0 through Bios and Uefi to Max at 3.
''' </summary>
Public Enum FirmwareType
    Unknown = 0
    Bios = 1
    Uefi = 2
    Max = 3
End Enum
