''' <summary>
''' Models one level of a dive profile and derives values for it from the owning profile.
''' `Compute_EAD_PPO2` turns the level's depth into equivalent air depth and oxygen partial
''' pressure, using the profile's oxygen level and depth unit. `UpdateTimeData` splits the level's
''' total Time into descent, work and move-to-next parts, using the next level and an ascent speed,
''' and sets a warning when they do not fit. Both methods read `parentprofile`, so it must be set
''' through the constructor before either is called. Each recomputed value raises a property change
''' notification.
''' </summary>
Public Class DiveLevel
    Inherits DiveStep

    Friend parentprofile As DiveProfile = Nothing
    ''' <summary>
    ''' These auto-properties are read-only to callers, but the methods below write their backing
    ''' fields and then notify by name.
    ''' </summary>
    Public ReadOnly Property EquivalentAirDepth As Double = 0
    Public ReadOnly Property PartialPressureOxygen As Double = 0
    Public ReadOnly Property DescentTime As Double = 0
    Friend _worktime As Double = 0
    Friend _movetonexttime As Double = 0
    Friend _warning As Boolean = False
    Friend _warningmessage As String = String.Empty

    Public ReadOnly Property WorkTime As Double
        Get
            Return _worktime
        End Get
    End Property
    Public ReadOnly Property MoveToNextTime As Double
        Get
            Return _movetonexttime
        End Get
    End Property
    Public ReadOnly Property Warning As Boolean
        Get
            Return _warning
        End Get
    End Property
    Public ReadOnly Property WarningMessage As String
        Get
            Return _warningmessage
        End Get
    End Property

    Friend Sub Compute_EAD_PPO2()
        _EquivalentAirDepth = DecoConversionUtilities.GetEquivalentAirDepth(Depth, parentprofile.OxygenLevel, parentprofile.DecoTableManager.FamilyDetail.DepthUnit)
        _PartialPressureOxygen = DecoConversionUtilities.GetPartialPressureOxygen(Depth, parentprofile.OxygenLevel, parentprofile.DecoTableManager.FamilyDetail.DepthUnit)
        NotifyPropertyChanged("EquivalentAirDepth")
        NotifyPropertyChanged("PartialPressureOxygen")
    End Sub


    Friend Overridable Sub UpdateTimeData(nextlvl As MultiLevel, ascentspeed As Double)

        ' For treatment tables, every time split is zeroed and any warning is cleared.
        If parentprofile.DecoTableManager.TreatmentTable Then
            _DescentTime = 0
            _worktime = 0
            _movetonexttime = 0
            _warning = False
            _warningmessage = ""
            NotifyPropertyChanged("DescentTime")
            NotifyPropertyChanged("WorkTime")
            NotifyPropertyChanged("MoveToNextTime")
            NotifyPropertyChanged("Warning")
            NotifyPropertyChanged("WarningMessage")
            Exit Sub
        End If

        ' Descent is counted from the surface to this level's absolute depth. For example, a depth
        ' of 30 at a descent speed of 10 gives 3.
        _DescentTime = Depth / parentprofile.DecoTableManager.FamilyDetail.DescentSpeed
        ' When the descent alone exceeds the level time, the whole time is counted as work and a
        ' warning is set.
        If DescentTime > Time Then
            _warning = True
            _warningmessage = "Descent Time at Recommended Max. Speed is longer than Total Bottom Time"
            _DescentTime = 0
            _worktime = Time
            _movetonexttime = 0
        Else
            If nextlvl IsNot Nothing Then
                ' A positive or zero difference means the next level is shallower, so ascent speed
                ' applies; a negative one uses descent speed. For example, going from 30 to 20 at
                ' an ascent speed of 10 takes 1.
                Dim relativedepth As Double = Depth - nextlvl.Depth
                If relativedepth >= 0 Then
                    _movetonexttime = relativedepth / ascentspeed
                Else
                    _movetonexttime = Math.Abs(relativedepth) / parentprofile.DecoTableManager.FamilyDetail.DescentSpeed
                End If
                ' For example, a Time of 20 with a descent of 3 and a move of 1 leaves 16 of work.
                ' A zero ascent speed makes the move infinite, which drives this negative and into
                ' the fallback below.
                _worktime = Time - DescentTime - MoveToNextTime

                ' This uses the same fallback as a descent overrun: all of Time counts as work,
                ' and the other parts are zeroed.
                If WorkTime < 0 Then
                    _DescentTime = 0
                    _worktime = Time
                    _movetonexttime = 0
                    _warning = True
                    _warningmessage = "Accounting descent to first level and displacement to next level, there is no time left for Bottom Work"
                Else
                    _warning = False
                    _warningmessage = ""
                End If
            Else
                ' The last level has no move to a next level, so only the descent is subtracted.
                _warning = False
                _warningmessage = ""
                _worktime = Time - DescentTime
                _movetonexttime = 0
            End If
        End If
        ' Notifications are raised for every branch, whether or not a value actually changed.
        NotifyPropertyChanged("DescentTime")
        NotifyPropertyChanged("WorkTime")
        NotifyPropertyChanged("MoveToNextTime")
        NotifyPropertyChanged("Warning")
        NotifyPropertyChanged("WarningMessage")
    End Sub


    Friend Sub New(parent As DiveProfile)
        parentprofile = parent
    End Sub
End Class
