Imports App.Resources

''' <summary>
''' Fixed settings of the metric Canadian family. Every value is set once by a ReadOnly field
''' initializer and no property has a setter, so the values never change after construction. The
''' table keys come from string resources 269 to 273, the same five keys the feet family uses.
''' </summary>
Public Class FamilyDetail_DCIEM_M
    Implements IFamilyDetail
    ' Return list of Table Keys in order

    Private ReadOnly mDepthUnit As DepthUnit = DepthUnit.MSW
    ' Return Depth Unit (M or FSW)

    Private ReadOnly mDepthUnitStr As String = DecoStringUtilities.GetDepthUnitStr(DepthUnit)
    ' Return Depth Unit String (m or ft)

    Private ReadOnly mSpeedUnitStr As String = DecoStringUtilities.GetSpeedUnitStr(DepthUnit)
    ' Return Speed Unit String (m/min or ft/min)

    ' ----------------------------------------------------------------------------
    ' DESCENT / ASCENT SPEED PARAMETER

    Private ReadOnly mDescentSpeed As Double = 18.0 ' Final
    ' Return the depth change/descent speed (Default = 18 m/min) M Ft

    Private ReadOnly mWaterAscentSpeed As Double = 18.0 ' Final
    ' Return the depth change/ascent speed (Default = 18 m/min) M Ft

    Private ReadOnly mChamberAscentSpeed As Double = 18.0 ' Final
    ' Return the depth change/ascent speed to chamber (Default = 18 m/min) M Ft

    ' ----------------------------------------------------------------------------
    ' DEPTH AND BOTTOM TIME MARGIN PARAMETERS

    Private ReadOnly mScheduleDepthMargin As Double = 0.0  ' Final
    ' For repeat dives, a schedule depth margin will be added when the 
    ' bottom time will carry the ascent beyond the previous MSB maxmium. 
    ' The relevant repetitive schedule will be searched by adding the margin
    ' to the depth.

    Private ReadOnly mScheduleBottomTimeMargin As Double = 0.0 ' Final
    ' the Standard Dive Table used to determine Decompression requirement depends
    ' on depth and bottom time criteria, and the depth and bottom time are 
    ' incremented up to the next dive profile. Applied to Initial Dive and Repeat Dives.

    ' ----------------------------------------------------------------------------
    ' STANDARD SPEED VALUES

    Private ReadOnly mRiskFactorsAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {})
    ''' <summary>
    ''' Empty, so a membership check returns False for every key of this family. The risk factor
    ''' list above is empty as well.
    ''' </summary>
    Private ReadOnly mNitroxAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {})
    ''' <summary>
    ''' Holds all five keys of FamilyTables. A key added to FamilyTables but not here is not
    ''' reported as accounted for repeat dives.
    ''' </summary>
    Private ReadOnly mRepetitiveAccountedTables As ObjectModel.ReadOnlyCollection(Of String) = New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString269(), StringResources.GetString270(), StringResources.GetString271(), StringResources.GetString272(), StringResources.GetString273()})
    ' This is a list of the tables use the implement the risk factors and standard speeds of the Procedure
    ' Note that not all tables may use these parameters.
    ' If a table is not in the list, the increment will be zero.
    ' Full Dive Planner (plus Surface Decompression Procedure)

    Private ReadOnly mMultiLevelAccountedTables As ObjectModel.ReadOnlyCollection(Of String) = New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString270()})
    ' This is a list of the tables use the implement 3 minute Stop Time Requirement
    ' Full Dive Planner (plus Surface Decompression Procedure)

    ' ----------------------------------------------------------------------------
    ' MULTI LEVEL AND SURFACE DECOMPRESSION PROCEDURE PARAMETERS
    ' This diver designation is for display only.
    ' For the Multi-Level Procedure, the relevant depth and multi-level stop time will be found
    ' in Table Mr2 or table Ni2 for the multi-level safety stop designation. 
    ' The depth for the use of Table Mr are defined in those tables.

    Private ReadOnly mSafetyStopDepth As Double = 3.0 ' Final
    ' Return for which depth is the Safety Stop = 3 M (Current Final)
    Private ReadOnly mSafetyStopTime1 As Double = 5.0 ' Final
    ' Return for how many minutes should the safety stop be = 5' (Current Final)
    Private ReadOnly mSafetyStopTime2 As Double = 5.0 ' Final
    ' Return a safety stop increment in minutes when a diver is in Table 3. (Current Final)

#Region "Drop for Software Tool"
    ''' <summary>
    ''' Empty, so a surface stop membership check returns False for every key.
    ''' </summary>
    Private ReadOnly mSurfaceStopAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {})
    ' Not used by choice in the current implementation

    Private ReadOnly mCustomSpeedAccountedTables As ObjectModel.ReadOnlyCollection(Of String) = New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString269(), StringResources.GetString270(), StringResources.GetString271(), StringResources.GetString272(), StringResources.GetString273()})
    ' The inclusion of a table in this list indicates that the selected Custom Speed value
    ' will be used.  If a table is not in the list, the Table Standard Speed will be 
    ' used regardless of the selected value.

    Private ReadOnly mBTincrementAccountedTables As ObjectModel.ReadOnlyCollection(Of String) = New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString269(), StringResources.GetString270(), StringResources.GetString271(), StringResources.GetString272(), StringResources.GetString273()})
    ' Tables in this class list are incremented to the next bottom time if applicable except air heliox tables.

    Private ReadOnly mBTincrement As Integer = 0
    ' Bottom Time Increments are not required for Canadian Decompression Procedures

    Private ReadOnly mTreatmentTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {})
    ' Not used by choice in the current implementation
#End Region

    ' ----------------------------------------------------------------------------
    ' IFamilyDetail Class Property Interface
    Public ReadOnly Property FamilyTables() As List(Of String) Implements IFamilyDetail.FamilyTables
        ' Return list of Table Keys in order
        Get
            ' A new list is built on every call, so a caller that sorts or edits it does not
            ' change the next result. Order matters: index i here pairs with index i of
            ' AlternateFamilyTables.
            Return New List(Of String) From {StringResources.GetString269(), StringResources.GetString270(), StringResources.GetString271(), StringResources.GetString272(), StringResources.GetString273()}
        End Get
    End Property

    ''' <summary>
    ''' Friend and not part of IFamilyDetail, so it is reachable only through this concrete type
    ''' inside the assembly.
    ''' </summary>
    Friend ReadOnly Property AlternateFamilyTables() As List(Of String) Implements IFamilyDetail.FamilyTableFiles
        ' Return list of Table Category Labels in order
        Get
            ' Five labels, one per key above at the same index, so both lists must keep the same
            ' length and order. These are the odd resources 1 to 9; the feet family uses the even
            ' ones 0 to 8.
            Return New List(Of String) From {StringResources.GetString1(), StringResources.GetString3(), StringResources.GetString5(), StringResources.GetString7(), StringResources.GetString9()}
        End Get
    End Property

    ' ----------------------------------------------------------------------------
    ' DEPTH UNIT AND REPORT PROPERTIES
    Public ReadOnly Property DepthUnit() As DepthUnit Implements IFamilyDetail.DepthUnit
        ' Return Depth Unit (M or FSW)
        Get
            ' mDepthUnitStr and mSpeedUnitStr call this getter from their field initializers.
            ' Initializers run in declaration order, so mDepthUnit must stay declared above them
            ' or they would be built from the enum default.
            Return mDepthUnit
        End Get
    End Property
    Public ReadOnly Property DepthUnitStr() As String Implements IFamilyDetail.DepthUnitStr
        ' Return Depth Unit String (m or ft)
        Get
            Return mDepthUnitStr
        End Get
    End Property
    Public ReadOnly Property SpeedUnitStr() As String Implements IFamilyDetail.SpeedUnitStr
        ' Return Speed Unit String (m/min or ft/min)
        Get
            Return mSpeedUnitStr
        End Get
    End Property

    ' ----------------------------------------------------------------------------
    ' DESCENT / ASCENT SPEED PARAMETER
    Public ReadOnly Property DescentSpeed() As Double Implements IFamilyDetail.DescentSpeed
        ' Return the depth change/descent speed (Default = 18 m/min) M Ft
        Get
            ' All three speeds are in m/min, the unit of SpeedUnitStr. Example: leaving 36 m at 18
            ' m/min takes 2 minutes to reach the surface.
            Return mDescentSpeed
        End Get
    End Property
    Public ReadOnly Property WaterAscentSpeed() As Double Implements IFamilyDetail.WaterAscentSpeed
        ' Return the depth change/ascent speed (Default = 18 m/min) M Ft
        Get
            Return mWaterAscentSpeed
        End Get
    End Property
    ''' <summary>
    ''' Same 18 m/min as the in-water ascent, so a chamber ascent from 18 m also takes 1 minute.
    ''' </summary>
    Public ReadOnly Property ChamberAscentSpeed() As Double Implements IFamilyDetail.ChamberAscentSpeed
        ' Return the depth change/ascent speed to chamber (Default = 18 m/min) M Ft
        Get
            Return mChamberAscentSpeed
        End Get
    End Property

    ' ----------------------------------------------------------------------------
    ' DEPTH AND BOTTOM TIME MARGIN PARAMETERS
    ' For repeat dives, a schedule depth margin will be added when the 
    ' bottom time will carry the ascent beyond the previous MSB maxmium. 
    ' The relevant repetitive schedule will be searched by adding the margin
    ' to the depth.

    ' the Standard Dive Table used to determine Decompression requirement depends
    ' on depth and bottom time criteria, and the depth and bottom time are 
    ' incremented up to the next dive profile. Applied to Initial Dive and Repeat Dives.

    Public ReadOnly Property ScheduleDepthMargin() As Double Implements IFamilyDetail.ScheduleDepthMargin
        ' For repeat diving the relevant repetitive schedule is selected from the Table of Repetitive Groups.
        ' For multi-level diving the relevant tab is selected from the Multi Level Tables.
        ' In both cases, after an initial search using the profile's depth and bottom time, if the ascent 
        ' begins beyond the prevous Maximum Square Boundary (MSB), Duckworth two-phase procedure drops the diver
        ' to a safer table. These paramaters may introduce a depth margin to avoid an ascent beyond an MSB.
        Get
            ' Zero, so the schedule search uses the profile depth unchanged; a 21 m dive is looked
            ' up at 21 + 0 = 21 m.
            Return mScheduleDepthMargin
        End Get
    End Property
    Public ReadOnly Property ScheduleBottomTimeMargin() As Double Implements IFamilyDetail.ScheduleBottomTimeMargin
        ' Duckworth's two-phase procedure illustrates that the acceptability of a Table depends on
        ' depth and maximum bottom time, and that deeper bottom times can fall within the requirements
        ' of the shallower Table.  There may be a need to increment the depth and bottom time
        Get
            ' Zero, so bottom time is not padded before the table lookup; 25 minutes stays 25.
            Return mScheduleBottomTimeMargin
        End Get
    End Property

    ' ----------------------------------------------------------------------------
    ' STANDARD SPEED VALUES

    Public ReadOnly Property RiskFactorsAccountedTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.RiskFactorsAccountedTables
        ' This is a list of the tables use the implement the risk factors and standard speeds of the Procedure
        ' Note that not all tables may use these parameters.
        ' If a table is not in the list, the increment will be zero.
        Get
            Return mRiskFactorsAccountedTables
        End Get
    End Property
    Public ReadOnly Property NitroxAccountedTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.NitroxAccountedTables
        ' This is a list of the tables use the implement Nitrox Risk Factor and Standard Speeds of the Procedure
        ' Note that not all tables may use these parameters.
        ' If a table is not in the list, the increment will be zero.
        ' Not used in DCIEM 1983
        Get
            Return mNitroxAccountedTables
        End Get
    End Property
    Public ReadOnly Property RepetitiveAccountedTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.RepetitiveAccountedTables
        ' This is a list of the tables use the implement the risk factors and standard speeds of the Procedure
        ' Note that not all tables may use these parameters.
        ' If a table is not in the list, the increment will be zero.
        ' Full Dive Planner (plus Surface Decompression Procedure)
        Get
            Return mRepetitiveAccountedTables
        End Get
    End Property
    Public ReadOnly Property MultiLevelAccountedTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.MultiLevelAccountedTables
        ' This is a list of the tables use the implement 3 minute Stop Time Requirement
        ' Full Dive Planner (plus Surface Decompression Procedure)
        Get
            ' Only the key from resource 270 is listed, so only that table is accounted for the
            ' multi-level stop; the other four keys return False.
            Return mMultiLevelAccountedTables
        End Get
    End Property

    ' ----------------------------------------------------------------------------
    ' MULTI LEVEL AND SURFACE DECOMPRESSION PROCEDURE PARAMETERS
    ' This diver designation is for display only.
    ' For the Multi-Level Procedure, the relevant depth and multi-level stop time will be found
    ' in Table Mr2 or table Ni2 for the multi-level safety stop designation. 
    ' The depth for the use of Table Mr are defined in those tables.

    Public ReadOnly Property SafetyStopDepth() As Double Implements IFamilyDetail.SafetyStopDepth
        ' Return for which depth is the Safety Stop = 3 M (Current Final)
        Get
            ' In metres, matching DepthUnit; the feet family gives the same stop as 10 ft.
            Return mSafetyStopDepth
        End Get
    End Property
    Public ReadOnly Property SafetyStopTime1() As Double Implements IFamilyDetail.SafetyStopTime1
        ' Return for how many minutes should the safety stop be = 5 ' (Current Final)
        Get
            Return mSafetyStopTime1
        End Get
    End Property
    Public ReadOnly Property SafetyStopTime2() As Double Implements IFamilyDetail.SafetyStopTime2
        ' Return a safety stop increment in minutes when a diver is in Table 3. (Current Final)
        Get
            ' Equal to SafetyStopTime1, so the base stop and the increment are both 5 minutes
            ' here.
            Return mSafetyStopTime2
        End Get
    End Property

#Region "dropped for Tool"

    Public ReadOnly Property SurfaceStopAccountedTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.SurfaceStopAccountedTables
        ' Not used by choice in the current implementation
        Get
            Return mSurfaceStopAccountedTables
        End Get
    End Property
    Public ReadOnly Property CustomSpeedAccountedTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.CustomSpeedAccountedTables
        ' The inclusion of a table in this list indicates that the selected Custom Speed value
        ' will be used.  If a table is not in the list, the Table Standard Speed will be 
        ' used regardless of the selected value.
        Get
            ' All five keys are listed, so the selected custom speed applies to every table of
            ' this family instead of the 18 m/min standard.
            Return mCustomSpeedAccountedTables
        End Get
    End Property
    Public ReadOnly Property BTIncrementsAccountedTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.BTIncrementsAccountedTables
        ' Tables in this class list are incremented to the next bottom time if applicable except air heliox tables.
        Get
            Return mBTincrementAccountedTables
        End Get
    End Property
    Public ReadOnly Property BTIncrements() As Integer Implements IFamilyDetail.BTIncrements
        ' Bottom Time Increments are not required for Canadian Decompression Procedures
        Get
            ' Zero for this family even though every table is listed in
            ' BTIncrementsAccountedTables; the list and the step size are set separately.
            Return mBTincrement
        End Get
    End Property
    Public ReadOnly Property TreatmentTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.TreatmentTables
        ' Not used by choice in the current implementation
        Get
            ' Empty, so this family offers no treatment table.
            Return mTreatmentTables
        End Get
    End Property
#End Region

End Class
