''' <summary>
''' Working load in the water column
''' </summary>
Public Enum Workloads
    Low
    Medium
    ''' <summary>
    ''' Values are Low 0, Medium 1, Low_Medium 2 and High 3, so numeric order does not follow load.
    ''' </summary>
    Low_Medium
    High
End Enum
