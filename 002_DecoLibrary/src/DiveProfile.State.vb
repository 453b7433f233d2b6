''' <summary>
''' The state that every profile holds: its table manager, schedule editor, first level, oxygen
''' level and multi-level targets. Derived profiles set these fields in their constructors.
''' </summary>
Partial Public MustInherit Class DiveProfile

    Protected _decotablemanager As DecoTableManager
    Private _firstlevel As DiveLevel

    Protected _scheduleeditor As ScheduleEditor
    Public ReadOnly Property ScheduleEditor As ScheduleEditor
        Get
            Return _scheduleeditor
        End Get
    End Property

    Friend _oxygenlevel As Double = 21
    Friend _MultiLevelDive As Boolean = False

    Friend ReadOnly _multilevelspecs As New List(Of MultiLevel)
    Public ReadOnly Property MultiLevelDive_Targets As ObjectModel.ReadOnlyCollection(Of MultiLevel)
        Get
            Return _multilevelspecs.AsReadOnly
        End Get
    End Property

End Class
