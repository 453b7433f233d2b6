''' <summary>
''' Secure boot state: Unavailable at 0, then Disabled and Enabled.
''' </summary>
Public Enum SecureBoot
    Unavailable = 0
    Disabled = 1
    Enabled = 2
End Enum
