''' <summary>
''' Certification states, numbered from NotAvailable at 0 through TestMode at 4.
''' </summary>
Public Enum Certification
    NotAvailable = 0
    NotRequired = 1
    Override = 2
    Required = 3
    TestMode = 4
End Enum
