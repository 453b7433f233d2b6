Imports System.Xml
Imports DataStorageLibrary

''' <summary>
''' The table family and the selected table of a profile, with the family's settings and the
''' table data loaded from the library's resources. Handlers added with
''' AddHandler_OnSelectionChanged run when another table is selected.
''' </summary>
Public Class DecoTableManager
    Inherits ObservableObject

    Private _selectionchanged As EventHandler

    Private _family As TableFamily
    Private _unitifunspecified As DepthUnit
    Private _familydetail As IFamilyDetail
    Private _selectedtable As String

    Private _divingtabledata As DecoTableData
    Private _divingtabledataname As String
    Private _dciemrepetitive As DecoTableData_DCIEMRepetitive
    Private _norwegianrepetitive As DecoTableData_NorwegianRepetitive

    ''' <summary>
    ''' A table name that the family does not list (also "") selects the family's first table. A
    ''' family without settings of its own (McDermott) is taken as None. unit is the unit of the
    ''' families without tables (None, Chamber, Saturation).
    ''' </summary>
    Public Sub New(family As TableFamily, unit As DepthUnit, Optional table As String = "")
        Init(family, unit, table)
    End Sub

    Public Sub New(node As XmlNode)
        Dim element As XmlElement = node
        Dim family As TableFamily = DecoStringUtilities.GetTableFamily(XmlUtilities.LoadElement_String(element, "Family", ""))
        Dim unit As DepthUnit = CType(XmlUtilities.LoadElement_Integer(element, "UnitIfUnspecified", CInt(DepthUnit.Ft)), DepthUnit)
        Init(family, unit, XmlUtilities.LoadElement_String(element, "SelectedTable", ""))
    End Sub

    Private Sub Init(family As TableFamily, unit As DepthUnit, table As String)
        If family = TableFamily.McDermott Then family = TableFamily.None
        _family = family
        _unitifunspecified = unit
        Select Case family
            Case TableFamily.DCIEM_Ft
                _familydetail = New FamilyDetail_DCIEM_Ft
            Case TableFamily.DCIEM_M
                _familydetail = New FamilyDetail_DCIEM_M
            Case TableFamily.MT92
                _familydetail = New FamilyDetail_MT92
            Case TableFamily.Norwegian
                _familydetail = New FamilyDetail_Norwegian
            Case TableFamily.USN
                _familydetail = New FamilyDetail_USN
            Case Else
                If unit = DepthUnit.Ft Or unit = DepthUnit.FSW Or unit = DepthUnit.FFW Then
                    _familydetail = New FamilyDetail_None_Ft(unit)
                Else
                    _familydetail = New FamilyDetail_None_M(unit)
                End If
        End Select
        If _familydetail.FamilyTables.Contains(table) Then
            _selectedtable = table
        Else
            _selectedtable = _familydetail.FamilyTables(0)
        End If
    End Sub

    Friend Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement
        Dim node As XmlElement = xmlDoc.CreateElement(nodename)
        XmlUtilities.AppendChild(xmlDoc, node, DecoStringUtilities.GetTableFamilyStr(Family), "Family")
        XmlUtilities.AppendChild(xmlDoc, node, CInt(UnitIfUnspecified), "UnitIfUnspecified")
        XmlUtilities.AppendChild(xmlDoc, node, SelectedTable, "SelectedTable")
        Return node
    End Function

    Public ReadOnly Property Family As TableFamily
        Get
            Return _family
        End Get
    End Property

    Public ReadOnly Property UnitIfUnspecified As DepthUnit
        Get
            Return _unitifunspecified
        End Get
    End Property

    Public ReadOnly Property FamilyDetail As IFamilyDetail
        Get
            Return _familydetail
        End Get
    End Property

    ''' <summary>
    ''' One of FamilyDetail.FamilyTables; other names are ignored. A new selection runs the
    ''' handlers.
    ''' </summary>
    Public Property SelectedTable As String
        Get
            Return _selectedtable
        End Get
        Set(value As String)
            If value <> _selectedtable AndAlso FamilyDetail.FamilyTables.Contains(value) Then
                _selectedtable = value
                NotifyPropertyChanged("SelectedTable")
                If _selectionchanged IsNot Nothing Then _selectionchanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Public ReadOnly Property TreatmentTable As Boolean
        Get
            Return FamilyDetail.TreatmentTables.Contains(SelectedTable)
        End Get
    End Property

    Public ReadOnly Property SurfaceStopAllowed As Boolean
        Get
            Return FamilyDetail.SurfaceStopAccountedTables.Contains(SelectedTable)
        End Get
    End Property

    Public ReadOnly Property CustomSpeedAllowed As Boolean
        Get
            Return FamilyDetail.CustomSpeedAccountedTables.Contains(SelectedTable)
        End Get
    End Property

    Public ReadOnly Property BTIncrementsAllowed As Boolean
        Get
            Return FamilyDetail.BTIncrementsAccountedTables.Contains(SelectedTable)
        End Get
    End Property

    Public ReadOnly Property NitroxAllowed As Boolean
        Get
            Return FamilyDetail.NitroxAccountedTables.Contains(SelectedTable)
        End Get
    End Property

    Public Sub AddHandler_OnSelectionChanged(handler As EventHandler)
        _selectionchanged = CType([Delegate].Combine(_selectionchanged, handler), EventHandler)
    End Sub

    Public Sub RemoveHandler_OnSelectionChanged(handler As EventHandler)
        _selectionchanged = CType([Delegate].Remove(_selectionchanged, handler), EventHandler)
    End Sub

    ''' <summary>
    ''' The selected table's data, loaded once per selection from the resource that
    ''' FamilyTableFiles names at the table's index; Nothing for the families without tables.
    ''' </summary>
    Friend ReadOnly Property DivingTableData As DecoTableData
        Get
            If Not Family < TableFamily.None Then Return Nothing
            Dim file As String = FamilyDetail.FamilyTableFiles(FamilyDetail.FamilyTables.IndexOf(SelectedTable))
            If _divingtabledata Is Nothing OrElse _divingtabledataname <> file Then
                _divingtabledata = New DecoTableData(file, Family)
                _divingtabledataname = file
            End If
            Return _divingtabledata
        End Get
    End Property

    Friend ReadOnly Property TableData_DCIEMRepetitive As DecoTableData_DCIEMRepetitive
        Get
            If _dciemrepetitive Is Nothing Then _dciemrepetitive = New DecoTableData_DCIEMRepetitive(ft:=Family = TableFamily.DCIEM_Ft)
            Return _dciemrepetitive
        End Get
    End Property

    Friend ReadOnly Property TableData_NorwegianRepetitive As DecoTableData_NorwegianRepetitive
        Get
            If _norwegianrepetitive Is Nothing Then _norwegianrepetitive = New DecoTableData_NorwegianRepetitive()
            Return _norwegianrepetitive
        End Get
    End Property

End Class
