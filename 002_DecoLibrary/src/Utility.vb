' Provides shared helpers for a decompression library: a base class that raises property-change
' notifications, plain field holders for repetitive-dive and diver-risk data, pressure and depth
' arithmetic, and two-way mapping between enum values and resource strings. All the depth math
' goes through BarToDepthConverter, which picks one of two Core constants by unit, so every
' pressure result depends on that choice. The string mappers read their text from StringResources,
' and each parser shares resource getters with its formatter, so changing a resource affects both
' directions. Apart from ObservableObject's event, the helpers hold no state and are all Shared.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports App.Resources

''' <summary>
''' Base for bindable objects; derived classes should call NotifyPropertyChanged from a setter after
''' storing the new value, so listeners read the updated value.
''' </summary>
Public Class ObservableObject
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills propertyName with the calling member's name when the argument is
    ''' omitted, so a setter can call this with no arguments. An explicit Nothing or empty name is
    ''' passed through unchanged to the event args. RaiseEvent does nothing when no handler is
    ''' attached.
    ''' </summary>
    Public Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class

''' <summary>
''' Plain public fields with no validation or change notification; callers fill and read them
''' directly.
''' </summary>
Public Class RepetitiveDiveData

    Public LastSurfaceReached As DateTime
    Public LastGroup As String
    Public LastBottomTime As Double
    Public LastDeltaP As Double

End Class
''' <summary>
''' Three independent flags; a new instance has all of them False.
''' </summary>
Public Class DiverRiskFactorData
    Public AgeOver50 As Boolean
    Public BmiOver30 As Boolean
    Public Sedentary As Boolean
End Class

Public Class DecoConversionUtilities

    ''' <summary>
    ''' Converts gauge depth to absolute pressure by dividing by the unit's factor and adding one
    ''' for the surface, then multiplies by the oxygen fraction, where oxygenlevel is a percentage.
    ''' With factor c, depth 2c and 32 percent gives (2 + 1) * 0.32 = 0.96, rounded to five places.
    ''' </summary>
    Public Shared Function GetPartialPressureOxygen(ByVal depth As Double, ByVal oxygenlevel As Double, ByVal unit As DepthUnit) As Double

        Dim bartodepthconverter = DecoConversionUtilities.BarToDepthConverter(unit)

        Return Math.Round((((depth / bartodepthconverter) + 1) * (oxygenlevel / 100)), 5)

    End Function

    ''' <summary>
    ''' Scales absolute depth by the nitrogen share relative to air, using 79 as the air nitrogen
    ''' percentage, then converts back to gauge depth. At 21 percent oxygen the result equals the
    ''' input, since 79 * (depth + c) / 79 - c = depth; richer mixes give a shallower depth.
    ''' </summary>
    Public Shared Function GetEquivalentAirDepth(ByVal depth As Double, ByVal oxygenlevel As Double, ByVal unit As DepthUnit) As Double

        Dim bartodepthconverter = DecoConversionUtilities.BarToDepthConverter(unit)

        Dim ead = (((100 - oxygenlevel) * (depth + bartodepthconverter)) / 79) - bartodepthconverter

        ' High oxygen levels can push the result above the surface, for example 100 percent gives
        ' -c, so negatives are clamped to zero.
        If ead < 0 Then ead = 0

        Return Math.Round(ead, 5)

    End Function

    ''' <summary>
    ''' Unlike the other helpers, this takes the factor directly, so the caller must pass the factor
    ''' matching the unit of ead. Absolute pressure in bar times the square root of bottom time: ead
    ''' 0 and bt 25 give 1 * 5 = 5. A negative bt yields NaN.
    ''' </summary>
    Public Shared Function GetPressureRootTime(ByVal ead As Double, ByVal bt As Double, ByVal bartodepthconverter As Double) As Double

        Return Math.Round(((ead / bartodepthconverter) + 1) * Math.Sqrt(bt), 5)

    End Function

    ''' <summary>
    ''' The three feet-based units share one Core constant; every other value, including the metre
    ''' units and anything unlisted, gets the metre constant.
    ''' </summary>
    Public Shared Function BarToDepthConverter(ByVal unit As DepthUnit) As Double

        Dim converter As Double

        If unit = DepthUnit.FFW Or unit = DepthUnit.FSW Or unit = DepthUnit.Ft Then
            converter = Core.BarToFSWConverter
        Else
            converter = Core.BarToMSWConverter
        End If

        Return converter

    End Function

    ''' <summary>
    ''' Inverse of DepthToBar for the same unit; neither adds nor removes the one-bar surface
    ''' offset, so both work on gauge values.
    ''' </summary>
    Public Shared Function BarToDepth(ByVal pressure As Double, du As DepthUnit) As Double
        Return pressure * BarToDepthConverter(du)
    End Function

    Public Shared Function DepthToBar(ByVal depth As Double, du As DepthUnit) As Double
        Return depth / BarToDepthConverter(du)
    End Function

End Class

Public Class DecoStringUtilities

    ''' <summary>
    ''' Applies a resource-defined substitution, then parses with the invariant culture and any
    ''' number style, so the result does not depend on regional settings. Unparseable text yields
    ''' NaN rather than an exception; callers must test with Double.IsNaN because NaN compares
    ''' unequal to everything. Passing Nothing throws, since Replace is called on it.
    ''' </summary>
    Friend Shared Function StringToDouble(ByVal value As String) As Double

        Dim result As Double

        If Not Double.TryParse(value.Replace(StringResources.GetString34(), StringResources.GetString35()), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, result) Then
            result = Double.NaN
        End If

        Return result

    End Function

    ''' <summary>
    ''' Matches the whole string against the same resources GetTableFamilyStr returns, so formatting
    ''' one of the eight families and parsing the text gives that family back; unmatched text gives
    ''' None.
    ''' </summary>
    Public Shared Function GetTableFamily(ByVal value As String) As TableFamily

        Dim tablefamily As TableFamily

        Select Case value
            Case StringResources.GetString36()
                tablefamily = TableFamily.DCIEM_Ft
            Case StringResources.GetString37()
                tablefamily = TableFamily.DCIEM_M
            Case StringResources.GetString38()
                tablefamily = TableFamily.McDermott
            Case StringResources.GetString39()
                tablefamily = TableFamily.MT92
            Case StringResources.GetString40()
                tablefamily = TableFamily.Norwegian
            Case StringResources.GetString41()
                tablefamily = TableFamily.USN
            Case StringResources.GetString42()
                tablefamily = TableFamily.Chamber
            Case StringResources.GetString43()
                tablefamily = TableFamily.Saturation
            Case Else
                tablefamily = TableFamily.None
        End Select

        Return tablefamily

    End Function

    ''' <summary>
    ''' None and any value outside the eight named families share the fallback resource, which
    ''' GetTableFamily does not test for.
    ''' </summary>
    Public Shared Function GetTableFamilyStr(TableFamily As TableFamily) As String

        Dim tableFamilyStr As String

        Select Case TableFamily
            Case DecoLibrary.TableFamily.DCIEM_Ft
                tableFamilyStr = StringResources.GetString36()
            Case DecoLibrary.TableFamily.DCIEM_M
                tableFamilyStr = StringResources.GetString37()
            Case DecoLibrary.TableFamily.McDermott
                tableFamilyStr = StringResources.GetString38()
            Case DecoLibrary.TableFamily.MT92
                tableFamilyStr = StringResources.GetString39()
            Case DecoLibrary.TableFamily.Norwegian
                tableFamilyStr = StringResources.GetString40()
            Case DecoLibrary.TableFamily.USN
                tableFamilyStr = StringResources.GetString41()
            Case DecoLibrary.TableFamily.Chamber
                tableFamilyStr = StringResources.GetString42()
            Case DecoLibrary.TableFamily.Saturation
                tableFamilyStr = StringResources.GetString43()
            Case Else
                tableFamilyStr = StringResources.GetString44()
        End Select

        Return tableFamilyStr

    End Function

    ''' <summary>
    ''' selectedTable must not be Nothing. The MT92 branch needs an exact match and supports three
    ''' levels, while other tables only separate High from Low_Medium and accept the High text
    ''' anywhere inside value. A missing value defaults to the lowest level of its branch.
    ''' </summary>
    Public Shared Function GetWorkload(ByVal value As String, selectedTable As String) As Workloads

        Dim workload As Workloads

        If selectedTable.Contains("MT92") Then

            If value Is Nothing Then
                workload = Workloads.Low
            Else
                If value.Equals(StringResources.GetString46()) Then
                    workload = Workloads.Medium
                ElseIf value.Equals(StringResources.GetString47()) Then
                    workload = Workloads.High
                Else
                    workload = Workloads.Low
                End If
            End If

        Else

            If value Is Nothing Then
                workload = Workloads.Low_Medium
            Else
                If value.Contains(StringResources.GetString47()) Then
                    workload = Workloads.High
                Else
                    workload = Workloads.Low_Medium
                End If
            End If

        End If

        Return workload

    End Function

    ''' <summary>
    ''' Low_Medium and any unlisted value share the fallback text; Medium and High reuse the texts
    ''' GetWorkload matches, so those two round-trip.
    ''' </summary>
    Public Shared Function GetWorkloadStr(Workload As Workloads) As String

        Dim workloadstr As String

        Select Case Workload
            Case DecoLibrary.Workloads.Low
                workloadstr = StringResources.GetString48()
            Case DecoLibrary.Workloads.Medium
                workloadstr = StringResources.GetString46()
            Case DecoLibrary.Workloads.High
                workloadstr = StringResources.GetString47()
            Case Else
                workloadstr = StringResources.GetString49()
        End Select

        Return workloadstr

    End Function

    ''' <summary>
    ''' Only text containing the Cold resource selects Cold; Nothing and everything else default to
    ''' Neutral_Warm.
    ''' </summary>
    Public Shared Function GetThermalComfort(ByVal value As String) As ThermalComforts

        Dim comfort As ThermalComforts

        If value Is Nothing Then
            comfort = ThermalComforts.Neutral_Warm
        Else
            If value.Contains(StringResources.GetString50()) Then
                comfort = ThermalComforts.Cold
            Else
                comfort = ThermalComforts.Neutral_Warm
            End If
        End If

        Return comfort

    End Function

    ''' <summary>
    ''' Cold's text is the resource GetThermalComfort searches for, so it round-trips; every other
    ''' value gets the second resource.
    ''' </summary>
    Public Shared Function GetThermalComfortStr(ThermalComfort As ThermalComforts) As String

        Dim ThermalComfortstr As String

        Select Case ThermalComfort
            Case DecoLibrary.ThermalComforts.Cold
                ThermalComfortstr = StringResources.GetString50()
            Case Else
                ThermalComfortstr = StringResources.GetString51()
        End Select

        Return ThermalComfortstr

    End Function

    ''' <summary>
    ''' M and any unlisted value share the same resource.
    ''' </summary>
    Public Shared Function GetDepthUnitStr(depthunit As DepthUnit) As String

        Dim depthunitstr As String

        Select Case depthunit
            Case DecoLibrary.DepthUnit.FSW
                depthunitstr = StringResources.GetString52()
            Case DecoLibrary.DepthUnit.FFW
                depthunitstr = StringResources.GetString53()
            Case DecoLibrary.DepthUnit.MSW
                depthunitstr = StringResources.GetString54()
            Case DecoLibrary.DepthUnit.MFW
                depthunitstr = StringResources.GetString55()
            Case DecoLibrary.DepthUnit.Ft
                depthunitstr = StringResources.GetString56()
            Case DecoLibrary.DepthUnit.M
                depthunitstr = StringResources.GetString57()
            Case Else
                depthunitstr = StringResources.GetString57()
        End Select

        Return depthunitstr

    End Function

    ''' <summary>
    ''' As with depth labels, M and unlisted values share one resource.
    ''' </summary>
    Public Shared Function GetSpeedUnitStr(unit As DepthUnit) As String

        Dim speedunit As String

        Select Case unit
            Case DecoLibrary.DepthUnit.FSW
                speedunit = StringResources.GetString58()
            Case DecoLibrary.DepthUnit.FFW
                speedunit = StringResources.GetString59()
            Case DecoLibrary.DepthUnit.MSW
                speedunit = StringResources.GetString60()
            Case DecoLibrary.DepthUnit.MFW
                speedunit = StringResources.GetString61()
            Case DecoLibrary.DepthUnit.Ft
                speedunit = StringResources.GetString62()
            Case DecoLibrary.DepthUnit.M
                speedunit = StringResources.GetString63()
            Case Else
                speedunit = StringResources.GetString63()
        End Select

        Return speedunit

    End Function

    ''' <summary>
    ''' Groups units as BarToDepthConverter does: FSW, FFW and Ft get one label, the metre units and
    ''' unlisted values the other, so the label matches the factor chosen for the same unit.
    ''' </summary>
    Public Shared Function GetLengthUnitStr(unit As DepthUnit) As String

        Dim lengthunit As String

        Select Case unit
            Case DecoLibrary.DepthUnit.FSW
                lengthunit = StringResources.GetString56()
            Case DecoLibrary.DepthUnit.FFW
                lengthunit = StringResources.GetString56()
            Case DecoLibrary.DepthUnit.MSW
                lengthunit = StringResources.GetString57()
            Case DecoLibrary.DepthUnit.MFW
                lengthunit = StringResources.GetString57()
            Case DecoLibrary.DepthUnit.Ft
                lengthunit = StringResources.GetString56()
            Case DecoLibrary.DepthUnit.M
                lengthunit = StringResources.GetString57()
            Case Else
                lengthunit = StringResources.GetString57()
        End Select

        Return lengthunit

    End Function

End Class
