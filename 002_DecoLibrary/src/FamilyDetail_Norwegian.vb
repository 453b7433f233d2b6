Imports App.Resources

''' <summary>
''' Metric Norwegian family with four table keys, resources 274 to 277. Unlike the Canadian
''' families, it lists every table for nitrox and risk factors, splits its tables between repetitive
''' and surface stop use, and accepts no custom speed.
''' </summary>
Public Class FamilyDetail_Norwegian
	Implements IFamilyDetail

	''' <summary>
	''' Uses DepthUnit.M, not the MSW member the metric Canadian family uses. It must stay above
	''' mDepthUnitStr and mSpeedUnitStr, whose initializers read it through the DepthUnit property
	''' in declaration order.
	''' </summary>
	Private ReadOnly mDepthUnit As DepthUnit = DepthUnit.M
	' Return Depth Unit (M or FSW)

	Private ReadOnly mDepthUnitStr As String = DecoStringUtilities.GetDepthUnitStr(DepthUnit)
	' Return Depth Unit String (m or ft)

	Private ReadOnly mSpeedUnitStr As String = DecoStringUtilities.GetSpeedUnitStr(DepthUnit)
	' Return Speed Unit String (m/min or ft/min)


	' DESCENT / ASCENT SPEED PARAMETER
	Private ReadOnly mDescentSpeed As Double = 20 ' Defualt 18 m/min 60 Ft
	' Return the depth change/descent speed (Default = 18 m/min) M Ft

	Private ReadOnly mWaterAscentSpeed As Double = 10 ' Defualt 18 m/min 60 Ft
	' Return the depth change/ascent speed (Default = 18 m/min) M Ft

	Private ReadOnly mChamberAscentSpeed As Double = 10 ' Defualt 18 m/min 60 Ft
	' Return the depth change/ascent speed to chamber (Default = 18 m/min) M Ft

	' DEPTH AND BOTTOM TIME MARGIN PARAMETERS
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

	Private ReadOnly mNitroxAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString274(), StringResources.GetString275(), StringResources.GetString276(), StringResources.GetString277()})
	''' <summary>
	''' Same four keys as the nitrox list above and as FamilyTables.
	''' </summary>
	Private ReadOnly mRiskFactorsAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString274(), StringResources.GetString275(), StringResources.GetString276(), StringResources.GetString277()})
	''' <summary>
	''' Holds only the first and third keys. The second and fourth keys are the ones in
	''' mSurfaceStopAccountedTables, so each table falls in exactly one of the two groups.
	''' </summary>
	Private ReadOnly mRepetitiveAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString274(), StringResources.GetString276()})
	' This is a list of the tables use the implement the risk factors and standard speeds of the Procedure
	' Note that not all tables may use these parameters.
	' If a table is not in the list, the increment will be zero.
	Private ReadOnly mMultiLevelAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString274(), StringResources.GetString276()})

	''' <summary>
	''' In metres. The 5 m stop is deeper than the 3 m stop of the metric Canadian family; the base
	''' stop time is 3 minutes and the increment is 5.
	''' </summary>
	Private ReadOnly mSafetyStopDepth As Double = 5
	' Return for which depth is the Safety Stop = 3 M (Current Final)
	Private ReadOnly mSafetyStopTime1 As Double = 3
	' Return for how many minutes should the safety stop be = 5' (Current Final)
	Private ReadOnly mSafetyStopTime2 As Double = 5
	' Return a safety stop increment in minutes when a diver is in Table 3. (Current Final)

	Private ReadOnly mSurfaceStopAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString275(), StringResources.GetString277()})

	''' <summary>
	''' Empty, so the table standard speed applies to every table whatever custom speed is selected.
	''' </summary>
	Private ReadOnly mCustomSpeedAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {})
	' The inclusion of a table in this list indicates that the selected Custom Speed value
	' will be used.  If a table is not in the list, the Table Standard Speed will be 
	' used regardless of the selected value.

	Private ReadOnly mBTincrementAccountedTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {StringResources.GetString274(), StringResources.GetString275(), StringResources.GetString276(), StringResources.GetString277()})
	' Tables in this class list are incremented to the next bottom time if applicable except air heliox tables.

	Private ReadOnly mBTincrement As Integer = 0

	Private ReadOnly mTreatmentTables As New ObjectModel.ReadOnlyCollection(Of String)(New String() {})
	' Not used by choice in the current implementation


#Region "IFamilyDetail Class Property Interface"
	Public ReadOnly Property FamilyTables() As List(Of String) Implements IFamilyDetail.FamilyTables
		'Return list of Table Keys in order
		Get
			' Built fresh on each call. Its order pairs index by index with AlternateFamilyTables.
			Return New List(Of String) From {StringResources.GetString274(), StringResources.GetString275(), StringResources.GetString276(), StringResources.GetString277()}
		End Get
	End Property

	Friend ReadOnly Property AlternateFamilyTables() As List(Of String) Implements IFamilyDetail.FamilyTableFiles
		' Return list of Table Category Labels in order
		Get
			' Has only two distinct labels, each used twice: the first and third keys share one
			' label, and the second and fourth share the other. A label therefore does not
			' identify a single table, and mapping a label back to a key is ambiguous.
			Return New List(Of String) From {StringResources.GetString27(), StringResources.GetString29(), StringResources.GetString27(), StringResources.GetString29()}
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
			' In m/min. Descent is 20 while both ascents are 10, so reaching 30 m takes 1.5
			' minutes but leaving it takes 3 minutes.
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
			' Same 10 m/min as the water ascent; 15 m to the surface takes 1.5 minutes.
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
			' Zero, so the schedule search uses the profile depth as given.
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
	Public ReadOnly Property NitroxAccountedTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.NitroxAccountedTables
		' This is a list of the tables use the implement Nitrox Risk Factor and Standard Speeds of the Procedure
		' Note that not all tables may use these parameters.
		' If a table is not in the list, the increment will be zero.
		Get
			Return mNitroxAccountedTables
		End Get
	End Property
	Public ReadOnly Property RiskFactorsAccountedTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.RiskFactorsAccountedTables
		' This is a list of the tables use the implement the risk factors and standard speeds of the Procedure
		' Note that not all tables may use these parameters.
		' If a table is not in the list, the increment will be zero.
		Get
			Return mRiskFactorsAccountedTables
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
			Return mMultiLevelAccountedTables
		End Get
	End Property

	' MULTI LEVEL AND SURFACE DECOMPRESSION PROCEDURE PARAMETERS
	Public ReadOnly Property SafetyStopDepth() As Double Implements IFamilyDetail.SafetyStopDepth
		' Return for which depth is the Safety Stop = 3 M (Current Final)
		Get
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
			Return mSafetyStopTime2
		End Get
	End Property

	Public ReadOnly Property SurfaceStopAccountedTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.SurfaceStopAccountedTables
		Get
			' Holds the second and fourth keys, which are the ones left out of the repetitive and
			' multi-level lists.
			Return mSurfaceStopAccountedTables
		End Get
	End Property
	Public ReadOnly Property CustomSpeedAccountedTables() As ObjectModel.ReadOnlyCollection(Of String) Implements IFamilyDetail.CustomSpeedAccountedTables
		' The inclusion of a table in this list indicates that the selected Custom Speed value
		' will be used.  If a table is not in the list, the Table Standard Speed will be 
		' used regardless of the selected value.
		Get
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
		Get
			' Zero, while all four tables stay listed in BTIncrementsAccountedTables.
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
