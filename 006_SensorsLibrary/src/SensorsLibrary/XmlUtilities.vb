' Shared helpers that append text child elements and read typed values back from a parent
' element's children. Each reader returns its default when the child is missing or its text
' doesn't parse. The array overloads try several names in order and return the first usable one,
' so one value can be looked up under alternative names. Dates are written in a comma-separated
' form starting with ADS, and read back from that form or from any text Date.TryParse accepts.
Imports System.Xml

Namespace SensorsLibrary
Friend Class XmlUtilities

#Region "String"

    ''' <summary>
    ''' A Nothing child yields an empty element. Other values go through ToString, which for numbers
    ''' follows the current culture, as do the TryParse calls that read them back. A Date argument
    ''' binds to the Date overload below, not this one.
    ''' </summary>
    Friend Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, child As Object, childname As String)
        Dim xmlchild As XmlElement = doc.CreateElement(childname)
        If child IsNot Nothing Then
            If TypeOf child Is String Then
                xmlchild.InnerText = CType(child, String)
            Else
                xmlchild.InnerText = child.ToString
            End If
        End If
        parent.AppendChild(xmlchild)
    End Sub

    ''' <summary>
    ''' Names are XPath expressions evaluated relative to the parent. A Nothing parent or blank name
    ''' yields Nothing, which every reader turns into its default.
    ''' </summary>
    Private Shared Function GetNode(ByRef parentnode As XmlElement, childnodename As String) As XmlNode
        If parentnode Is Nothing OrElse String.IsNullOrWhiteSpace(childnodename) Then Return Nothing
        Return parentnode.SelectSingleNode(childnodename)
    End Function

    ''' <summary>
    ''' An element that is present but empty returns an empty string, not defaultvalue.
    ''' </summary>
    Friend Shared Function LoadElement_String(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As String = Nothing) As String
        Dim cnode As XmlNode = GetNode(parentnode, childnodename)
        If cnode IsNot Nothing Then Return cnode.InnerText
        Return defaultvalue
    End Function

    ''' <summary>
    ''' The first name whose element exists wins even if its text is empty; names after it are not
    ''' tried.
    ''' </summary>
    Friend Shared Function LoadElement_String(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As String = Nothing) As String
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim cnode As XmlNode = GetNode(parentnode, childnodename)
                If cnode IsNot Nothing Then Return cnode.InnerText
            Next
        End If
        Return defaultvalue
    End Function

#End Region

#Region "Boolean"

    ''' <summary>
    ''' Boolean.TryParse accepts only True or False, in any case and with surrounding whitespace, so
    ''' text such as 1 falls back to defaultvalue.
    ''' </summary>
    Friend Shared Function LoadElement_Boolean(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As Boolean = False) As Boolean
        Dim cnode As XmlNode = GetNode(parentnode, childnodename)
        Dim cvalue As Boolean
        If cnode IsNot Nothing AndAlso Boolean.TryParse(cnode.InnerText, cvalue) Then Return cvalue
        Return defaultvalue
    End Function

    ''' <summary>
    ''' Names are tried in order; a name whose element is missing or unparsable moves on to the
    ''' next.
    ''' </summary>
    Friend Shared Function LoadElement_Boolean(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As Boolean = False) As Boolean
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim cnode As XmlNode = GetNode(parentnode, childnodename)
                Dim cvalue As Boolean
                If cnode IsNot Nothing AndAlso Boolean.TryParse(cnode.InnerText, cvalue) Then Return cvalue
            Next
        End If
        Return defaultvalue
    End Function

#End Region

#Region "Byte"

    ''' <summary>
    ''' Text outside 0 to 255, such as 300, fails TryParse and returns defaultvalue.
    ''' </summary>
    Public Shared Function LoadElement_Byte(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As Byte = 0) As Byte
        Dim cnode As XmlNode = GetNode(parentnode, childnodename)
        Dim cvalue As Byte
        If cnode IsNot Nothing AndAlso Byte.TryParse(cnode.InnerText, cvalue) Then Return cvalue
        Return defaultvalue
    End Function

#End Region

#Region "Double"

    ''' <summary>
    ''' The NaN default lets callers tell a missing or unparsable value from a stored 0.
    ''' </summary>
    Friend Shared Function LoadElement_Double(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As Double = Double.NaN) As Double
        Dim cnode As XmlNode = GetNode(parentnode, childnodename)
        Dim cvalue As Double
        If cnode IsNot Nothing AndAlso Double.TryParse(cnode.InnerText, cvalue) Then Return cvalue
        Return defaultvalue
    End Function

    Friend Shared Function LoadElement_Double(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As Double = Double.NaN) As Double
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim cnode As XmlNode = GetNode(parentnode, childnodename)
                Dim cvalue As Double
                If cnode IsNot Nothing AndAlso Double.TryParse(cnode.InnerText, cvalue) Then Return cvalue
            Next
        End If
        Return defaultvalue
    End Function

#End Region

#Region "Enum"

    ''' <summary>
    ''' There is no default parameter: a missing or unparsable element returns the enum's zero
    ''' value. Enum.TryParse is case-sensitive here and also accepts numeric text, so 7 parses even
    ''' if no member has that value.
    ''' </summary>
    Friend Shared Function LoadElement_Enum(Of TEnum As Structure)(ByRef parentnode As XmlElement, childnodename As String) As TEnum
        Dim cnode As XmlNode = GetNode(parentnode, childnodename)
        Dim cvalue As TEnum
        If cnode IsNot Nothing AndAlso [Enum].TryParse(Of TEnum)(cnode.InnerText, cvalue) Then Return cvalue
        Return Nothing
    End Function


#End Region

#Region "Integer"

    ''' <summary>
    ''' Text outside the Integer range fails TryParse and returns defaultvalue.
    ''' </summary>
    Public Shared Function LoadElement_Integer(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As Integer = 0) As Integer
        Dim cnode As XmlNode = GetNode(parentnode, childnodename)
        Dim cvalue As Integer
        If cnode IsNot Nothing AndAlso Integer.TryParse(cnode.InnerText, cvalue) Then Return cvalue
        Return defaultvalue
    End Function

#End Region

#Region "UInteger"

    ''' <summary>
    ''' Parsed and returned as ULong, so the text "5000000000" (a 64-bit Modbus init value) loads.
    ''' </summary>
    Public Shared Function LoadElement_ULong(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As ULong = 0) As ULong
        Dim cnode As XmlNode = GetNode(parentnode, childnodename)
        Dim cvalue As ULong
        If cnode IsNot Nothing AndAlso ULong.TryParse(cnode.InnerText, cvalue) Then Return cvalue
        Return defaultvalue
    End Function

#End Region

#Region "UShort"

    ''' <summary>
    ''' Accepts 0 to 65535; 70000 or a negative number returns defaultvalue.
    ''' </summary>
    Public Shared Function LoadElement_UShort(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As UShort = 0) As UShort
        Dim cnode As XmlNode = GetNode(parentnode, childnodename)
        Dim cvalue As UShort
        If cnode IsNot Nothing AndAlso UShort.TryParse(cnode.InnerText, cvalue) Then Return cvalue
        Return defaultvalue
    End Function

#End Region

#Region "Date"

    ''' <summary>
    ''' Written as ADS followed by year, month, day, hour, minute and second, comma-separated and
    ''' without zero padding, so month 3 appears as 3. Milliseconds and DateTimeKind are not kept.
    ''' </summary>
    Public Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, childdate As Date, childname As String)
        Dim xmlchild As XmlElement = doc.CreateElement(childname)
        Dim text As String = "ADS,"
        text += childdate.Year.ToString
        text += ","
        text += childdate.Month.ToString
        text += ","
        text += childdate.Day.ToString
        text += ","
        text += childdate.Hour.ToString
        text += ","
        text += childdate.Minute.ToString
        text += ","
        text += childdate.Second.ToString

        xmlchild.InnerText = text

        parent.AppendChild(xmlchild)
    End Sub

    ''' <summary>
    ''' Text starting with ADS is split on commas. Fewer than seven fields throws IndexOutOfRange,
    ''' and a field that won't parse stays 0, so a month or day of 0 makes the Date constructor
    ''' throw; both are caught and return defaultvalue. Other text goes through Date.TryParse with
    ''' the current culture. An omitted default is Date.MinValue.
    ''' </summary>
    Public Shared Function LoadElement_Date(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As Date = Nothing) As Date

        Dim cnode As XmlNode = GetNode(parentnode, childnodename)
        If cnode IsNot Nothing Then
            Dim cvalue As Date
            If Not String.IsNullOrWhiteSpace(cnode.InnerText) AndAlso cnode.InnerText.StartsWith("ADS", StringComparison.Ordinal) Then
                Try
                    Dim fields() As String = cnode.InnerText.Split(","c)
                    Dim year, month, day, hour, minute, second As Integer
                    ' Field 0 holds the ADS marker, so the values start at index 1, and any fields
                    ' beyond index 6 are ignored.
                    Integer.TryParse(fields(1), year)
                    Integer.TryParse(fields(2), month)
                    Integer.TryParse(fields(3), day)
                    Integer.TryParse(fields(4), hour)
                    Integer.TryParse(fields(5), minute)
                    Integer.TryParse(fields(6), second)
                    cvalue = New Date(year, month, day, hour, minute, second)
                    Return cvalue
                Catch ex As Exception
                    Return defaultvalue
                End Try
            Else
                If Date.TryParse(cnode.InnerText, cvalue) Then
                    Return cvalue
                End If
            End If
        End If
        Return defaultvalue

    End Function

    ''' <summary>
    ''' A malformed ADS value, or other unparsable text, moves on to the next name.
    ''' </summary>
    Public Shared Function LoadElement_Date(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As Date = Nothing) As Date
        ' Each name is parsed the same way as in the single-name overload, tried in the order
        ' given.
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim cnode As XmlNode = GetNode(parentnode, childnodename)
                If cnode IsNot Nothing Then
                    Dim cvalue As Date
                    If Not String.IsNullOrWhiteSpace(cnode.InnerText) AndAlso cnode.InnerText.StartsWith("ADS", StringComparison.Ordinal) Then
                        Try
                            Dim fields() As String = cnode.InnerText.Split(","c)
                            Dim year, month, day, hour, minute, second As Integer
                            Integer.TryParse(fields(1), year)
                            Integer.TryParse(fields(2), month)
                            Integer.TryParse(fields(3), day)
                            Integer.TryParse(fields(4), hour)
                            Integer.TryParse(fields(5), minute)
                            Integer.TryParse(fields(6), second)
                            cvalue = New Date(year, month, day, hour, minute, second)
                            Return cvalue
                        Catch ex As Exception
                        End Try
                    Else
                        If Date.TryParse(cnode.InnerText, cvalue) Then
                            Return cvalue
                        End If
                    End If
                End If
            Next
        End If
        Return defaultvalue
    End Function

#End Region

End Class
End Namespace
