''' <summary>
''' Chooses between custom repetitive values and values taken from data.
''' </summary>
Public Enum RepetitiveDataSource
    Custom
    FromData
End Enum
