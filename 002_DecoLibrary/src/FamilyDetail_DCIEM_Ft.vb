Imports App.Resources

''' <summary>
''' Feet counterpart of the metric Canadian family. It uses the same five table keys, resources 269
''' to 273, so lists keyed by table name match between the two families; only the units, speeds and
''' stop depth differ.
''' </summary>
Public Class FamilyDetail_DCIEM_Ft
	Implements IFamilyDetail

	''' <summary>
	''' Must stay above mDepthUnitStr and mSpeedUnitStr. Their initializers read the DepthUnit
	''' property, which returns this field, and field initializers run in declaration order.
	''' </summary>
	Private ReadOnly mDepthUnit As DepthUnit = DepthUnit.FSW
	' Return Depth Unit (M or FSW)

	Private ReadOnly mDepthUnitStr As String = DecoStringUtilities.GetDepthUnitStr(DepthUnit)
	' Return Depth Unit String (m or ft)

	Private ReadOnly mSpeedUnitStr As String = DecoStringUtilities.GetSpeedUnitStr(DepthUnit)
	' Return Speed Unit String (m/min or ft/min)

	' DESCENT / ASCENT SPEED PARAMETER

	Private ReadOnly mDescentSpeed As Double = 60 ' Defualt 18 m/min 60 Ft
	' Return the depth change/descent speed (Default = 18 m/min) M Ft

	Private ReadOnly mWaterAscentSpeed As Double = 60 ' Defualt 18 m/min 60 Ft
	' Return the depth change/ascent speed (Default = 18 m/min) M Ft

	Private ReadOnly mChamberAscentSpeed As Double = 60 ' Defualt 18 m/min 60 Ft
	' Return the depth change/ascent speed to chamber (Default = 18 m/min) M Ft

	'DEPTH AND BOTTOM TIME MARGIN PARAMETERS
	Private ReadOnly mScheduleDepthMargin As Double = 0
	' For repeat dives, a schedule depth margin will be added when the 
	' bottom time will carry the ascent beyond the previous MSB maxmium. 
	' The relevant repetitive schedule will be searched by adding the margin
	' to the depth.

	Private ReadOnly mScheduleBottomTimeMargin As Double = 0
	' the Standard Dive Table used to determine Decompression requirement depends
	' on depth and bottom time criteria, and the depth and bottom time are 
	' incremented up to the next dive profile. Applied to Initial Dive and Repeat Dives.

	'STANDARD SPEED VALUES

	Private ReadOnly mRiskFactorsAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {})
	''' <summary>
	''' Empty, so no table here is treated as a nitrox table; the risk factor list above is empty as
	''' well.
	''' </summary>
	Private ReadOnly mNitroxAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {})
	'Nitrox Diving not permitted by DND 8
	'As such, the scope is Repetitive Tables Only
	Private ReadOnly mRepetitiveAccountedTables As ObjectModel.ReadOnlyCollection(Of String) = New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString269(), StringResources.GetString270(), StringResources.GetString271(), StringResources.GetString272(), StringResources.GetString273()})
	' This is a list of the tables use the implement the risk factors and standard speeds of the Procedure
	' Note that not all tables may use these parameters.
	' If a table is not in the list, the increment will be zero.
	'Full Dive Planner (plus Surface Decompression Procedure)

	Private ReadOnly mMultiLevelAccountedTables As ObjectModel.ReadOnlyCollection(Of String) = New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString270()})
	' This is a list of the tables use the implement 3 minute Stop Time Requirement
	'Full Dive Planner (plus Surface Decompression Procedure)

	' ----------------------------------------------------------------------------
	' MULTI LEVEL AND SURFACE DECOMPRESSION PROCEDURE PARAMETERS
	' This diver designation is for display only.
	' For the Multi-Level Procedure, the relevant depth and multi-level stop time will be found
	' in Table Mr2 or table Ni2 for the multi-level safety stop designation. 
	' The depth for the use of Table Mr are defined in those tables.

	Private ReadOnly mSafetyStopDepth As Double = 10
	' Return for which depth is the Safety Stop = 3 M (Current Final)
	Private ReadOnly mSafetyStopTime1 As Double = 5
	' Return for how many minutes should the safety stop be = 5' (Current Final)
	Private ReadOnly mSafetyStopTime2 As Double = 5
	' Return a safety stop increment in minutes when a diver is in Table 3. (Current Final)

	Private ReadOnly mSurfaceStopAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {})
	' Not used by choice in the current implementation

	Private ReadOnly mCustomSpeedAccountedTables As ObjectModel.ReadOnlyCollection(Of String) = New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString269(), StringResources.GetString270(), StringResources.GetString271(), StringResources.GetString272(), StringResources.GetString273()})
	' The inclusion of a table in this list indicates that the selected Custom Speed value
	' will be used.  If a table is not in the list, the Table Standard Speed will be 
	' used regardless of the selected value.

	Private ReadOnly mBTincrementAccountedTables As ObjectModel.ReadOnlyCollection(Of String) = New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString269(), StringResources.GetString270(), StringResources.GetString271(), StringResources.GetString272(), StringResources.GetString273()})
	'Tables in this class list are incremented to the next bottom time if applicable except air heliox tables.

	Private ReadOnly mBTincrement As Integer = 0
	'Bottom Time Increments are not required for Canadian Decompression Procedures

	Private ReadOnly mTreatmentTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {})
	' Not used by choice in the current implementation


#Region "IFamilyDetail Class Property Interface"
	Public ReadOnly Property FamilyTables() As List(Of String) Implements IFamilyDetail.FamilyTables
		'Return list of Table Keys in order
		Get
			' Built fresh on each call. It has the same keys and order as the metric family, so
			' index i names the same table in both families.
			Return New List(Of String) From {StringResources.GetString269(), StringResources.GetString270(), StringResources.GetString271(), StringResources.GetString272(), StringResources.GetString273()}
		End Get
	End Property

	Friend ReadOnly Property AlternateFamilyTables() As List(Of String) Implements IFamilyDetail.FamilyTableFiles
		' Return list of Table Category Labels in order
		Get
			' One label per key at the same index. These are the even resources 0 to 8, where the
			' metric family uses 1 to 9.
			Return New List(Of String) From {StringResources.GetString0(), StringResources.GetString2(), StringResources.GetString4(), StringResources.GetString6(), StringResources.GetString8()}
		End Get
	End Property

	Public ReadOnly Property DepthUnit() As DepthUnit Implements IFamilyDetail.DepthUnit
		' Return Depth Unit (M or FSW)
		Get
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

	' DESCENT / ASCENT SPEED PARAMETER
	Public ReadOnly Property DescentSpeed() As Double Implements IFamilyDetail.DescentSpeed
		' Return the depth change/descent speed (Default = 18 m/min) M Ft
		Get
			' In ft/min. 60 ft/min is the feet value of about 18 m/min, since 18 m is about 59 ft.
			' Example: 120 ft to the surface at 60 ft/min takes 2 minutes.
			Return mDescentSpeed
		End Get
	End Property
	Public ReadOnly Property WaterAscentSpeed() As Double Implements IFamilyDetail.WaterAscentSpeed
		' Return the depth change/ascent speed (Default = 18 m/min) M Ft
		Get
			Return mWaterAscentSpeed
		End Get
	End Property
	Public ReadOnly Property ChamberAscentSpeed() As Double Implements IFamilyDetail.ChamberAscentSpeed
		' Return the depth change/ascent speed to chamber (Default = 18 m/min) M Ft
		Get
			' Same 60 ft/min as the in-water ascent.
			Return mChamberAscentSpeed
		End Get
	End Property

	' DEPTH AND BOTTOM TIME MARGIN PARAMETERS
	Public ReadOnly Property ScheduleDepthMargin() As Double Implements IFamilyDetail.ScheduleDepthMargin
		' For repeat diving the relevant repetitive schedule is selected from the Table of Repetitive Groups.
		' For multi-level diving the relevant tab is selected from the Multi Level Tables.
		' In both cases, after an initial search using the profile's depth and bottom time, if the ascent 
		' begins beyond the prevous Maximum Square Boundary (MSB), Duckworth two-phase procedure drops the diver
		' to a safer table. These paramaters may introduce a depth margin to avoid an ascent beyond an MSB.
		Get
			' Zero, so repeat and multi-level searches use the profile depth as given; 70 ft stays
			' 70 ft.
			Return mScheduleDepthMargin
		End Get
	End Property
	Public ReadOnly Property ScheduleBottomTimeMargin() As Double Implements IFamilyDetail.ScheduleBottomTimeMargin
		' Duckworth's two-phase procedure illustrates that the acceptability of a Table depends on
		' depth and maximum bottom time, and that deeper bottom times can fall within the requirements
		' of the shallower Table.  There may be a need to increment the depth and bottom time
		Get
			Return mScheduleBottomTimeMargin
		End Get
	End Property

	'STANDARD SPEED VALUES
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
		' Not used in DCIEM 8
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
			' Only the key from resource 270 is listed, matching the metric family.
			Return mMultiLevelAccountedTables
		End Get
	End Property

	' MULTI LEVEL AND SURFACE DECOMPRESSION PROCEDURE PARAMETERS
	Public ReadOnly Property SafetyStopDepth() As Double Implements IFamilyDetail.SafetyStopDepth
		' Return for which depth is the Safety Stop = 3 M (Current Final)
		Get
			' 10 ft is the feet value of the 3 m stop used by the metric family; 3 m is about 9.8
			' ft.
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
			' Same 5 minutes as SafetyStopTime1.
			Return mSafetyStopTime2
		End Get
	End Property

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
			' Every key is listed, so a selected custom speed replaces the 60 ft/min standard for
			' all tables.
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
			' Zero, while all five tables stay listed in BTIncrementsAccountedTables.
			Return mBTincrement
		End Get
	End Property
	Public ReadOnly Property TreatmentTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.TreatmentTables
		' Not used by choice in the current implementation
		Get
			Return mTreatmentTables
		End Get
	End Property
#End Region

End Class
