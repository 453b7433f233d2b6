''' <summary>
''' Holds one level of a dive profile and derives its values from its depth and time plus the parent
''' profile's oxygen level, depth unit and speeds. UpdateEquivalentDepths sets equivalent air depth
''' and oxygen partial pressure. UpdateTimings splits Time into descent (Depth / DescentSpeed),
''' move-to-next and work time, dividing a zero or positive depth change from the previous level by
''' the given ascent speed and a negative one by descent speed. Depth 60, descent speed 30, time 20,
''' previous depth 40, ascent speed 10 gives descent 2, move 2, work 16. An overlong descent or move
''' sets a warning and counts all time as work, and treatment tables zero every timing.
''' </summary>
Public Class DiveLevel : Inherits DiveStep
    Private parentprofile As DiveProfile = Nothing
    Public ReadOnly Property EquivalentAirDepth As Double
        Get
            Return _equivalentairdepth
        End Get
    End Property
    Private _equivalentairdepth As Double = Nothing
    Public ReadOnly Property PartialPressureOxygen As Double
        Get
            Return _partialpressureoxygen
        End Get
    End Property
    Private _partialpressureoxygen As Double = Nothing
    Public ReadOnly Property DescentTime As Double
        Get
            Return _descentime
        End Get
    End Property
    Private _descentime As Double = Nothing
    Public ReadOnly Property WorkTime As Double
        Get
            Return _worktime
        End Get
    End Property
    Private _worktime As Double = Nothing
    Public ReadOnly Property MoveToNextTime As Double
        Get
            Return _movetonexttime
        End Get
    End Property
    Private _movetonexttime As Double = Nothing
    Public ReadOnly Property Warning As Boolean
        Get
            Return _warning
        End Get
    End Property
    Private _warning As Boolean = False
    Public ReadOnly Property WarningMessage As String
        Get
            Return _warningmessage
        End Get
    End Property
    Private _warningmessage As String = String.Empty
    Friend Sub UpdateEquivalentDepths()
        _equivalentairdepth = DecoConversionUtilities.GetEquivalentAirDepth(Depth, parentprofile.OxygenLevel, parentprofile.DecoTableManager.FamilyDetail.DepthUnit)
        _partialpressureoxygen = DecoConversionUtilities.GetPartialPressureOxygen(Depth, parentprofile.OxygenLevel, parentprofile.DecoTableManager.FamilyDetail.DepthUnit)
        NotifyPropertyChanged(String.Format(NameOf(EquivalentAirDepth)))
        NotifyPropertyChanged(String.Format(NameOf(PartialPressureOxygen)))
    End Sub
    Friend Overridable Sub UpdateTimings(ByVal previouslevel As MultiLevel, ByVal nextlevelascentspeed As Double)
        If Not parentprofile.DecoTableManager.TreatmentTable Then
            _descentime = Depth / parentprofile.DecoTableManager.FamilyDetail.DescentSpeed

            If DescentTime > Time Then
                _warning = True
                _warningmessage = "time error"
                _descentime = 0
                _worktime = Time
                _movetonexttime = 0
            Else
                If previouslevel IsNot Nothing Then
                    Dim delta As Double = Depth - previouslevel.Depth
                    If delta >= 0 Then
                        _movetonexttime = delta / nextlevelascentspeed
                    Else
                        _movetonexttime = Math.Abs(delta) / parentprofile.DecoTableManager.FamilyDetail.DescentSpeed
                    End If
                    _worktime = Time - DescentTime - MoveToNextTime

                    If _worktime < 0 Then
                        _descentime = 0
                        _worktime = Time
                        _movetonexttime = 0
                        _warning = True
                        _warningmessage = $"Movement's speed is too fast"
                    Else
                        _warning = False
                        _warningmessage = String.Empty
                    End If
                Else
                    _warning = False
                    _warningmessage = String.Empty
                    _worktime = Time - DescentTime
                    _movetonexttime = 0
                End If
            End If
        Else
            _descentime = 0
            _worktime = 0
            _movetonexttime = 0
            _warning = False
            _warningmessage = String.Empty
            NotifyPropertyChanged(String.Format(NameOf(DescentTime)))
            NotifyPropertyChanged(String.Format(NameOf(WorkTime)))
            NotifyPropertyChanged(String.Format(NameOf(MoveToNextTime)))
            NotifyPropertyChanged(String.Format(NameOf(Warning)))
            NotifyPropertyChanged(String.Format(NameOf(WarningMessage)))
            Return
        End If


        NotifyPropertyChanged(String.Format(NameOf(DescentTime)))
        NotifyPropertyChanged(String.Format(NameOf(WorkTime)))
        NotifyPropertyChanged(String.Format(NameOf(MoveToNextTime)))
        NotifyPropertyChanged(String.Format(NameOf(Warning)))
        NotifyPropertyChanged(String.Format(NameOf(WarningMessage)))
    End Sub
    Friend Sub New(profile As DiveProfile)
        parentprofile = profile
    End Sub
End Class
