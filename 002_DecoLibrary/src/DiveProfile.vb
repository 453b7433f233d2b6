' Abstract base that gives each profile a first DiveLevel owned by it and exposes the table
' manager subclasses assign; IsNitroxDive is True for any oxygen level other than 21.
Partial Public MustInherit Class DiveProfile
    Inherits ObservableObject

    Public MustOverride Property OxygenLevel As Double
    Public MustOverride Property MultiLevelDive As Boolean

    Protected Sub New()
        _firstlevel = New DiveLevel(Me)
    End Sub

    Public ReadOnly Property DecoTableManager As DecoTableManager
        Get
            Return _decotablemanager
        End Get
    End Property

    Public ReadOnly Property IsNitroxDive As Boolean
        Get
            Return Not (OxygenLevel = 21)
        End Get
    End Property
    Public ReadOnly Property FirstLevel As DiveLevel
        Get
            Return _firstlevel
        End Get
    End Property
End Class
