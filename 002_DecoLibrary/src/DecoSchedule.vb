' Models one decompression-table entry: its depth and bottom-time labels with their numeric
' values, repetition group, two no-decompression limits, three flags, and an ordered list of
' DecoStep stops. Each setter raises change notifications through ObservableObject, and
' re-announces derived properties such as Name and NoDLimit. CreateXmlNode writes the schedule to
' XML and the XmlNode constructor reads it back, with each step writing and reading its own
' element. The Steps list is handed out as the live instance, so code that edits steps must then
' call NotifyDecoStepsChange to refresh the derived decompression flags. DecoStep extends DiveStep
' with a gas, a surface-decompression flag and a slow-ascent penalty that TotalTime adds to the
' step time.
Imports System.Xml
Imports System.Xml.Serialization
Imports DataStorageLibrary
Imports System.ComponentModel

''' <summary>
''' Represents a decompression schdeule, which contains several DecoSteps
''' </summary>
Public Class DecoSchedule
    Inherits ObservableObject
    Implements DataStorageLibrary.IXmlObject

#Region "Fields"
    Private _tabledepth As String 'doc depth in tables
    Private _tabledepthval As Double 'numerical value of depths in tables
    Private _tablebottomtime As String 'bottom time in table
    Private _tablebottomtimeval As Double
    Private _repetitionGroup As String
    ''' <summary>
    ''' NaN stands for "no limit given". NoDLimit treats a NaN here as no limit at all, whatever
    ''' NoDLimit2 holds.
    ''' </summary>
    Private _nodlimit1 As Double = Double.NaN 'limit depth in meters. As displayed in tables
    Private _nodlimit2 As Double = Double.NaN 'limit depth in meters. As displayed in tables. Will be ommiteted  /2
    Private _bottomtimerestriction As Boolean
    Private _shouldbeavoided As Boolean

    Private _isstrenuous As Boolean
    ''' <summary>
    ''' Created once and never replaced. Clear and Add in ResetDecoSchedule, UpdateFrom and
    ''' LoadFromXmlNode all work on this same instance.
    ''' </summary>
    Private _Steps As List(Of DecoStep) = New System.Collections.Generic.List(Of DecoStep)

#End Region 'Fields

#Region "Constructors"

    ''' <summary>
    ''' Creates a deco schedule
    ''' </summary>
    Public Sub New()
        'Intentionally left blank
    End Sub

    ''' <summary>
    ''' Fills the fields straight from XML, so no change notifications fire. Callers should check
    ''' XmlLoadingFailed afterwards.
    ''' </summary>
    Public Sub New(node As Xml.XmlNode)
        LoadFromXmlNode(node)
    End Sub

#End Region 'Constructors

#Region "Properties"
    ''' <summary>
    ''' Gets the list of decompression steps
    ''' </summary>
    ''' <value>The steps.</value>
    Public ReadOnly Property Steps As List(Of DecoStep)
        Get
            ' Returns the live list, not a copy. Adding or removing steps raises no event until
            ' NotifyDecoStepsChange is called.
            Return _Steps
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the depth of the schedule
    ''' </summary>
    ''' <value>The depth.</value>
    Public Property TableDepth As String
        Get
            Return _tabledepth
        End Get
        Set(ByVal value As String)
            _tabledepth = value
            ' Name is built from this value, so listeners bound to Name are told as well.
            NotifyPropertyChanged("TableDepth")
            NotifyPropertyChanged("Name")
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the depth of the schedule
    ''' </summary>
    ''' <value>The depth.</value>
    Public Property TableDepthVal As Double
        Get
            Return _tabledepthval
        End Get
        Set(ByVal value As Double)
            _tabledepthval = value
            NotifyPropertyChanged("TableDepthVal")
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the bottom time of the schedule
    ''' </summary>
    ''' <value>The bottom time.</value>
    Public Property TableBottomTime As String
        Get
            Return _tablebottomtime
        End Get
        Set(ByVal value As String)
            _tablebottomtime = value
            NotifyPropertyChanged("TableBottomTime")
            ' Name also contains the bottom time, so it is re-announced here too.
            NotifyPropertyChanged("Name")
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the bottom time of the schedule
    ''' </summary>
    ''' <value>The bottom time.</value>
    Public Property TableBottomTimeVal As Double
        Get
            Return _tablebottomtimeval
        End Get
        Set(ByVal value As Double)
            _tablebottomtimeval = value
            NotifyPropertyChanged("TableBottomTimeVal")
        End Set
    End Property

    Public Property RepetitionGroup As String
        Get
            Return _repetitionGroup
        End Get
        Set(value As String)
            _repetitionGroup = value
            NotifyPropertyChanged("RepetitionGroup")
        End Set
    End Property

    ''' <summary>
    ''' Returns the lowest of the no-decompression limits
    ''' </summary>
    ''' <value>The no-decompression limit.</value>
    Public ReadOnly Property NoDLimit As Double
        Get
            ' NoDLimit2 only counts when NoDLimit1 is set. For example, 30 and 25 give 25; NaN and
            ' 20 give NaN; 30 and NaN give 30.
            If Double.IsNaN(NoDLimit1) Then
                Return Double.NaN
            Else
                'always return lowest
                If Double.IsNaN(NoDLimit2) = False AndAlso NoDLimit2 < NoDLimit1 Then
                    Return NoDLimit2
                Else
                    Return NoDLimit1
                End If
            End If
        End Get
    End Property

    Public Property NoDLimit1 As Double
        Get
            Return _nodlimit1
        End Get
        Set(value As Double)
            _nodlimit1 = value
            NotifyPropertyChanged("NoDLimit1")
            ' NoDLimit is derived from both limits, so it is re-announced whenever either one
            ' changes.
            NotifyPropertyChanged("NoDLimit")
        End Set
    End Property

    Public Property NoDLimit2 As Double
        Get
            Return _nodlimit2
        End Get
        Set(value As Double)
            _nodlimit2 = value
            NotifyPropertyChanged("NoDLimit2")
            NotifyPropertyChanged("NoDLimit")
        End Set
    End Property

    Public Property BottomTimeRestriction As Boolean
        Get
            Return _bottomtimerestriction
        End Get
        Set(ByVal value As Boolean)
            _bottomtimerestriction = value
            NotifyPropertyChanged("BottomTimeRestriction")
        End Set
    End Property


    Public Property ShouldBeAvoided As Boolean
        Get
            Return _shouldbeavoided
        End Get
        Set(ByVal value As Boolean)
            _shouldbeavoided = value
            NotifyPropertyChanged("ShouldBeAvoided")
        End Set
    End Property

    Public Property IsStrenuous As Boolean
        Get
            Return _isstrenuous
        End Get
        Set(ByVal value As Boolean)
            _isstrenuous = value
            NotifyPropertyChanged("IsStrenuous")
        End Set
    End Property

    ''' <summary>
    ''' Returns the deco schedule name (i.e. depth/time)
    ''' </summary>
    ''' <value>The name.</value>
    Public ReadOnly Property Name As String
        Get
            ' For example, TableDepth "12" and TableBottomTime "40" give "12/40". Unset strings
            ' concatenate as empty, which leaves just "/".
            Return TableDepth & "/" & TableBottomTime
        End Get
    End Property

    ''' <summary>
    ''' Returns whether this deco schedule has decompression steps (either within water or surface decompression)
    ''' </summary>
    ''' <value><c>true</c> if this instance has decompression; otherwise, <c>false</c>.</value>
    Public ReadOnly Property Decompression As Boolean
        Get
            ' Water stops are checked first. Either kind of stop makes the schedule count as
            ' having decompression.
            If WaterDecompression Then Return True
            If SurfaceDecompression Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns whether this deco schedule has water decompression steps
    ''' </summary>
    ''' <value><c>true</c> if this instance has decompression; otherwise, <c>false</c>.</value>
    Public ReadOnly Property WaterDecompression As Boolean
        Get
            For Each s As DecoStep In Steps
                ' A step counts as an in-water decompression stop only if it is not surface
                ' decompression and its lower-cased name contains none of "travel", "safety" or
                ' "move". So a step named "Safety Stop" at depth does not count.
                If s.SurfaceDecompression = False AndAlso Not s.Name.ToLower.Contains("travel") AndAlso Not s.Name.ToLower.Contains("safety") AndAlso Not s.Name.ToLower.Contains("move") Then
                    Return True
                End If
            Next

            Return False
        End Get
    End Property


    ''' <summary>
    ''' Returns whether this deco schedule has surface decompression steps
    ''' </summary>
    ''' <value><c>true</c> if this instance has decompression; otherwise, <c>false</c>.</value>
    Public ReadOnly Property SurfaceDecompression As Boolean
        Get
            For Each s As DecoStep In Steps
                ' A surface step counts only if its name contains "stop". Because And is used, the
                ' name test runs even for non-surface steps.
                If s.SurfaceDecompression = True And s.Name.ToLower.Contains("stop") Then
                    Return True
                End If
            Next

            Return False
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Reset the variablees of a deco schedule
    ''' </summary>
    Public Sub ResetDecoSchedule(Optional resetdepthdata As Boolean = True)
        ' Passing False keeps TableDepth and TableDepthVal, so the schedule can be refilled for
        ' the same depth.
        If resetdepthdata Then
            TableDepth = ""
            TableDepthVal = Double.NaN
        End If
        TableBottomTime = ""
        TableBottomTimeVal = Double.NaN
        NoDLimit1 = Double.NaN
        NoDLimit2 = Double.NaN

        RepetitionGroup = ""
        BottomTimeRestriction = False
        ShouldBeAvoided = False
        IsStrenuous = False
        ' Clearing the list raises nothing by itself, which is why the list-derived properties are
        ' announced explicitly below.
        Steps.Clear()

        NotifyPropertyChanged("Steps")
        NotifyPropertyChanged("Decompression")
        NotifyPropertyChanged("WaterDecompression")
        NotifyPropertyChanged("SurfaceDecompression")
    End Sub

    Public Sub UpdateFrom(ds As DecoSchedule)
        ' A Nothing source leaves this schedule untouched and raises no notifications.
        If ds Is Nothing Then Return

        TableDepth = ds.TableDepth
        TableDepthVal = ds.TableDepthVal
        NoDLimit1 = ds.NoDLimit1
        NoDLimit2 = ds.NoDLimit2
        TableBottomTime = ds.TableBottomTime
        TableBottomTimeVal = ds.TableBottomTimeVal
        RepetitionGroup = ds.RepetitionGroup
        BottomTimeRestriction = ds.BottomTimeRestriction
        ShouldBeAvoided = ds.ShouldBeAvoided
        IsStrenuous = ds.IsStrenuous

        'apply values
        Steps.Clear()
        For Each s As DecoStep In ds.Steps
            ' Each step is duplicated through CopyStep, so the two schedules never share DecoStep
            ' instances. A later SetDepthAndTime on one does not change the other.
            Steps.Add(DecoStep.CopyStep(s))
        Next

        NotifyPropertyChanged("Steps")
        NotifyPropertyChanged("Decompression")
        NotifyPropertyChanged("WaterDecompression")
        NotifyPropertyChanged("SurfaceDecompression")
    End Sub

    ''' <summary>
    ''' Library code that changes step contents or order calls this, so bound views recompute
    ''' Decompression, WaterDecompression and SurfaceDecompression.
    ''' </summary>
    Friend Sub NotifyDecoStepsChange()
        NotifyPropertyChanged("Steps")
        NotifyPropertyChanged("Decompression")
        NotifyPropertyChanged("WaterDecompression")
        NotifyPropertyChanged("SurfaceDecompression")
    End Sub

#Region "IXMLObject"
    ''' <summary>
    ''' The backing field _XmlLoadingFailed is set only by LoadFromXmlNode. It stays False for
    ''' schedules built with the parameterless constructor.
    ''' </summary>
    Friend ReadOnly Property XmlLoadingFailed As Boolean Implements DataStorageLibrary.IXmlObject.XmlLoadingFailed

    ''' <summary>
    ''' Writes the scalar values, then a Steps container with one Step element per step in list
    ''' order, then the three flags. LoadFromXmlNode looks elements up by name, so their order here
    ''' is not what reading depends on.
    ''' </summary>
    Public Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement Implements DataStorageLibrary.IXmlObject.CreateXmlNode
        Dim pnode As XmlElement = xmlDoc.CreateElement(nodename)

        'all primitive fields
        XmlUtilities.AppendChild(xmlDoc, pnode, TableDepth, "TableDepth")
        XmlUtilities.AppendChild(xmlDoc, pnode, TableDepthVal, "TableDepthVal")
        XmlUtilities.AppendChild(xmlDoc, pnode, TableBottomTime, "TableBottomTime")
        XmlUtilities.AppendChild(xmlDoc, pnode, TableBottomTimeVal, "TableBottomTimeVal")
        XmlUtilities.AppendChild(xmlDoc, pnode, RepetitionGroup, "RepetitionGroup")
        XmlUtilities.AppendChild(xmlDoc, pnode, NoDLimit1, "NoDLimit1")
        XmlUtilities.AppendChild(xmlDoc, pnode, NoDLimit2, "NoDLimit2")
        ' The Steps container is written even when the list is empty, which reads back as zero
        ' steps.
        Dim pnode2 As XmlElement = xmlDoc.CreateElement("Steps")
        For Each ds As DecoStep In Steps
            pnode2.AppendChild(ds.CreateXmlNode(xmlDoc, "Step"))
        Next
        pnode.AppendChild(pnode2)
        XmlUtilities.AppendChild(xmlDoc, pnode, BottomTimeRestriction, "BottomTimeRestriction")
        XmlUtilities.AppendChild(xmlDoc, pnode, ShouldBeAvoided, "ShouldBeAvoided")
        XmlUtilities.AppendChild(xmlDoc, pnode, IsStrenuous, "IsStrenuous")

        Return pnode
    End Function

    Private Sub LoadFromXmlNode(node As XmlNode) Implements DataStorageLibrary.IXmlObject.LoadFromXmlNode
        ' Cleared first so that every load reports its own outcome.
        _XmlLoadingFailed = False
        If node Is Nothing Then
            _XmlLoadingFailed = True
            Return
        End If

        ' Assigns the backing fields directly, bypassing the setters, so loading raises no
        ' property notifications.
        _tabledepth = XmlUtilities.LoadElement_String(node, "TableDepth")
        _tabledepthval = XmlUtilities.LoadElement_Double(node, "TableDepthVal")
        _tablebottomtime = XmlUtilities.LoadElement_String(node, "TableBottomTime")
        _tablebottomtimeval = XmlUtilities.LoadElement_Double(node, "TableBottomTimeVal")
        _repetitionGroup = XmlUtilities.LoadElement_String(node, "RepetitionGroup")

        ' Passes both "NoDLimit" and "NoDLimit1" as element names, so documents that store the
        ' first limit under either name can still be read.
        _nodlimit1 = XmlUtilities.LoadElement_Double(node, {"NoDLimit", "NoDLimit1"})
        _nodlimit2 = XmlUtilities.LoadElement_Double(node, "NoDLimit2")

        Dim pnode As XmlNode = node.SelectSingleNode("Steps")
        If pnode IsNot Nothing Then
            Dim l As XmlNodeList = pnode.SelectNodes("Step")
            If l IsNot Nothing Then
                For Each xnode As XmlNode In l
                    ' Each Step element builds its own DecoStep. A step whose load fails is left
                    ' out, and the schedule's own XmlLoadingFailed is not changed by it.
                    Dim step1 As DecoStep = New DecoStep(xnode)
                    If step1.XmlLoadingFailed = False Then Steps.Add(step1)
                Next
            End If
        End If


        ' An absent element reads as False, matching the field defaults.
        _bottomtimerestriction = XmlUtilities.LoadElement_Boolean(node, "BottomTimeRestriction", False)
        _shouldbeavoided = XmlUtilities.LoadElement_Boolean(node, "ShouldBeAvoided", False)
        _isstrenuous = XmlUtilities.LoadElement_Boolean(node, "IsStrenuous", False)
    End Sub

#End Region 'IXMLObject


End Class

''' <summary>
''' Represents a single decompression step
''' </summary>
Public Class DecoStep
    Inherits DiveStep

#Region "Fields"
    Private _Gas As String
    Private _SurfaceDecompression As Boolean
    ''' <summary>
    ''' Defaults to 0, so a step without a penalty has TotalTime equal to Time.
    ''' </summary>
    Private _slowascentpenality As Double = 0
#End Region 'Fields

#Region "Properties"

    Public ReadOnly Property Gas As String
        Get
            Return _Gas
        End Get
    End Property


    Public ReadOnly Property SurfaceDecompression As Boolean
        Get
            Return _SurfaceDecompression
        End Get
    End Property

    ''' <summary>
    ''' Gets the slow ascent penality.
    ''' </summary>
    ''' <value>The slow ascent penality.</value>
    Public ReadOnly Property SlowAscentPenality As Double
        Get
            Return _slowascentpenality
        End Get
    End Property

    Public ReadOnly Property TotalTime As Double
        Get
            ' For example, Time 5 with a penalty of 2 gives a TotalTime of 7.
            Return Time + SlowAscentPenality
        End Get
    End Property

#End Region 'Properties

#Region "Methods"

    ''' <summary>
    ''' Creates a decompression step with the specified depth.
    ''' </summary>
    ''' <param name="name">The name.</param>
    ''' <param name="depth">The depth.</param>
    ''' <param name="time">The time.</param>
    ''' <param name="gas">The gas.</param>
    ''' <param name="surfacedecompression">if set to <c>true</c> [surface decompression].</param>
    Friend Sub New(name As String, depth As Double, time As Double, gas As String, surfacedecompression As Boolean)
        ' The base constructor stores the name, depth and time. Only the deco-specific values are
        ' set here.
        MyBase.New(name, depth, time)
        _Gas = gas
        _SurfaceDecompression = surfacedecompression
    End Sub

    Friend Sub New(node As XmlNode)
        ' Runs the overriding LoadFromXmlNode below, which reads the DiveStep elements before the
        ' deco-specific ones.
        LoadFromXmlNode(node)
    End Sub

    ''' <summary>
    ''' Creates a copy of a deco step
    ''' </summary>
    ''' <param name="dstep"></param>
    ''' <returns>A copy</returns>
    Friend Shared Function CopyStep(dstep As DecoStep) As DecoStep
        ' Gas and the surface flag go through the constructor. The penalty has no constructor
        ' parameter, so it is copied into the field afterwards.
        Dim copy = New DecoStep(dstep.Name, dstep.Depth, dstep.Time, dstep.Gas, dstep.SurfaceDecompression)
        copy._slowascentpenality = dstep.SlowAscentPenality
        Return copy
    End Function

    Friend Sub SetDepthAndTime(newdepth As Double, newtime As Double)
        ' Each value raises a notification only when it actually differs. Because NaN never equals
        ' itself, a NaN value always counts as changed.
        If Me.Depth <> newdepth Then
            _depth = newdepth
            NotifyPropertyChanged("Depth")
        End If
        If Me.Time <> newtime Then
            _time = newtime
            NotifyPropertyChanged("Time")
        End If
    End Sub

    ''' <summary>
    ''' Unlike SetDepthAndTime, this always notifies. TotalTime is announced too because it includes
    ''' the penalty.
    ''' </summary>
    Friend Sub SetSlowAscentPenality(penality As Double)
        _slowascentpenality = penality
        NotifyPropertyChanged("SlowAscentPenality")
        NotifyPropertyChanged("TotalTime")
    End Sub

#End Region 'Methods

#Region "IXmlObject"
    Friend Overrides Function CreateXmlNode(xmlDoc As XmlDocument, nodename As String) As XmlElement
        ' The base element already holds the DiveStep values. The gas, surface flag and penalty
        ' are appended after them.
        Dim pnode As XmlElement = MyBase.CreateXmlNode(xmlDoc, nodename)

        XmlUtilities.AppendChild(xmlDoc, pnode, Gas, "Gas")
        XmlUtilities.AppendChild(xmlDoc, pnode, SurfaceDecompression, "SurfaceDecompression")
        XmlUtilities.AppendChild(xmlDoc, pnode, SlowAscentPenality, "SlowAscentPenality")

        Return pnode
    End Function

    Protected Overrides Sub LoadFromXmlNode(node As XmlNode)
        ' The base class loads the shared step values first. A missing SurfaceDecompression
        ' element reads as False, and a missing SlowAscentPenality reads as 0.
        MyBase.LoadFromXmlNode(node)

        _Gas = XmlUtilities.LoadElement_String(node, "Gas")
        _SurfaceDecompression = XmlUtilities.LoadElement_Boolean(node, "SurfaceDecompression", False)
        _slowascentpenality = XmlUtilities.LoadElement_Double(node, "SlowAscentPenality", 0)
    End Sub

#End Region 'IXMLObject


End Class
