Imports System.Xml
Imports DataStorageLibrary

''' <summary>
''' The diver's risk factors for a schedule editor: age over 50, BMI over 30, sedentary, cold
''' (thermal comfort) and high workload count one each. The total counts only for tables that
''' account risk factors (FamilyDetail.RiskFactorsAccountedTables); the editor turns it into
''' recommendations. Thermal comfort and workload also make a schedule strenuous.
''' </summary>
Public Class ScheduleModifier_RiskFactors
    Inherits ObservableObject

    Private ReadOnly editor As ScheduleEditor

    Friend Sub New(editor As ScheduleEditor)
        Me.editor = editor
    End Sub

#Region " Inputs "

    Private _ageover50 As Boolean
    Public Property AgeOver50 As Boolean
        Get
            Return _ageover50
        End Get
        Set(value As Boolean)
            If _ageover50 <> value Then
                _ageover50 = value
                NotifyPropertyChanged("AgeOver50")
                Recompute()
            End If
        End Set
    End Property

    Private _bmiover30 As Boolean
    Public Property BmiOver30 As Boolean
        Get
            Return _bmiover30
        End Get
        Set(value As Boolean)
            If _bmiover30 <> value Then
                _bmiover30 = value
                NotifyPropertyChanged("BmiOver30")
                Recompute()
            End If
        End Set
    End Property

    Private _sedentary As Boolean
    Public Property Sedentary As Boolean
        Get
            Return _sedentary
        End Get
        Set(value As Boolean)
            If _sedentary <> value Then
                _sedentary = value
                NotifyPropertyChanged("Sedentary")
                Recompute()
            End If
        End Set
    End Property

    Private _thermalcomfort As ThermalComforts = ThermalComforts.Neutral_Warm
    Public Property ThermalComfort As ThermalComforts
        Get
            Return _thermalcomfort
        End Get
        Set(value As ThermalComforts)
            If _thermalcomfort <> value Then
                _thermalcomfort = value
                NotifyPropertyChanged("ThermalComfort")
                Recompute()
            End If
        End Set
    End Property

    Private _workload As Workloads = Workloads.Low_Medium
    Public Property Workload As Workloads
        Get
            Return _workload
        End Get
        Set(value As Workloads)
            If _workload <> value Then
                _workload = value
                NotifyPropertyChanged("Workload")
                Recompute()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Takes the preset's inputs (when there is one), then the diver's data (when given);
    ''' computes nothing.
    ''' </summary>
    Friend Sub ApplyNewInputs(preset As ScheduleModifier_RiskFactors, data As DiverRiskFactorData)
        If preset IsNot Nothing Then
            _ageover50 = preset.AgeOver50
            _bmiover30 = preset.BmiOver30
            _sedentary = preset.Sedentary
            _thermalcomfort = preset.ThermalComfort
            _workload = preset.Workload
        End If
        If data IsNot Nothing Then
            _ageover50 = data.AgeOver50
            _bmiover30 = data.BmiOver30
            _sedentary = data.Sedentary
        End If
    End Sub

    ''' <summary>
    ''' A changed input recomputes the editor from L0, which computes the modifiers first.
    ''' </summary>
    Private Sub Recompute()
        editor.UpdateOutputs_L0_FromTable()
    End Sub

#End Region
#Region " Outputs "

    Public ReadOnly Property TotalRiskFactor As Integer

    Friend Sub ComputeOutputs_FromTable()
        Dim accounted As Boolean
        With editor.profile.DecoTableManager
            accounted = .FamilyDetail.RiskFactorsAccountedTables.Contains(.SelectedTable)
        End With
        Dim total As Integer = 0
        If accounted Then
            If AgeOver50 Then total += 1
            If BmiOver30 Then total += 1
            If Sedentary Then total += 1
            If ThermalComfort = ThermalComforts.Cold Then total += 1
            If Workload = Workloads.High Then total += 1
        End If
        _TotalRiskFactor = total
        NotifyPropertyChanged("TotalRiskFactor")
    End Sub

#End Region
#Region " Xml "

    Friend Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement
        Dim node As XmlElement = xmlDoc.CreateElement(nodename)
        XmlUtilities.AppendChild(xmlDoc, node, AgeOver50, "AgeOver50")
        XmlUtilities.AppendChild(xmlDoc, node, BmiOver30, "BmiOver30")
        XmlUtilities.AppendChild(xmlDoc, node, Sedentary, "Sedentary")
        XmlUtilities.AppendChild(xmlDoc, node, CInt(ThermalComfort), "ThermalComfort")
        XmlUtilities.AppendChild(xmlDoc, node, CInt(Workload), "Workload")
        Return node
    End Function

    Friend Sub LoadFromXmlNode(node As XmlNode)
        Dim element As XmlElement = node
        _ageover50 = XmlUtilities.LoadElement_Boolean(element, "AgeOver50", False)
        _bmiover30 = XmlUtilities.LoadElement_Boolean(element, "BmiOver30", False)
        _sedentary = XmlUtilities.LoadElement_Boolean(element, "Sedentary", False)
        _thermalcomfort = CType(XmlUtilities.LoadElement_Integer(element, "ThermalComfort", CInt(ThermalComforts.Neutral_Warm)), ThermalComforts)
        _workload = CType(XmlUtilities.LoadElement_Integer(element, "Workload", CInt(Workloads.Low_Medium)), Workloads)
    End Sub

#End Region
End Class
