' Writes typed values as child elements of an XML element and reads them back. When a child is
' missing or unreadable, the readers return a default chosen by the caller instead of throwing.
' Each type has an AppendChild overload that creates an element named after the field. Each type
' also has two readers: one takes a single child name, and the other tries a list of names in
' order until one exists and parses. Every reader finds children through GetXmlChildNode. Numbers
' are written and parsed with the invariant culture, floating-point text first goes through
' KeepLastSeparator, and dates use a comma-separated form tagged with a [D] prefix.
Imports System.Globalization
Imports System.Xml

''' <summary>
''' Every member is Shared. The ByRef document and element parameters are never reassigned by any
''' method here, so callers' variables keep pointing at the same objects.
''' </summary>
Public Class XmlUtilities

    ''' <summary>
    ''' Returns Nothing for a missing parent or a blank name, so every reader can treat both cases
    ''' like an absent child. The name goes to SelectSingleNode, so it is an XPath expression
    ''' evaluated relative to the parent, and only the first match is used. A name that is not valid
    ''' XPath makes that call throw.
    ''' </summary>
    Private Shared Function GetXmlChildNode(ByRef node As XmlElement, childname As String) As XmlNode
        If node Is Nothing OrElse String.IsNullOrWhiteSpace(childname) Then
            Return Nothing
        Else
            Return node.SelectSingleNode(childname)
        End If
    End Function

    'Boolean
    Public Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, child As Boolean, childname As String)
        ' CreateElement rejects names that are not valid XML names, and that holds for every
        ' AppendChild overload. Boolean.ToString gives "True" or "False", which Boolean.TryParse
        ' in the readers accepts regardless of case and surrounding whitespace.
        Dim newelement As XmlElement = doc.CreateElement(childname)
        newelement.InnerText = child.ToString()
        parent.AppendChild(newelement)
    End Sub
    ''' <summary>
    ''' Returns defaultvalue both when the child is absent and when its text is not a true/false
    ''' word, so "1" or "yes" gives the default rather than True.
    ''' </summary>
    Public Shared Function LoadElement_Boolean(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As Boolean = False) As Boolean
        Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
        Dim result As Boolean
        If node IsNot Nothing Then
            If Boolean.TryParse(node.InnerText, result) Then
                Return result
            Else
                Return defaultvalue
            End If
        Else
            Return defaultvalue
        End If
    End Function
    ''' <summary>
    ''' Names are tried in array order, and the first child that exists and parses wins. For
    ''' example, {"Enabled", "IsEnabled"} reads IsEnabled only when Enabled is absent or unparsable.
    ''' A null array skips the loop, and a null entry becomes Nothing in GetXmlChildNode and is
    ''' passed over.
    ''' </summary>
    Public Shared Function LoadElement_Boolean(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As Boolean = False) As Boolean
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
                Dim result As Boolean
                If node IsNot Nothing Then
                    If Boolean.TryParse(node.InnerText, result) Then
                        Return result
                    End If
                End If
            Next
        End If
        Return defaultvalue
    End Function

    'Byte
    Public Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, child As Byte, childname As String)
        Dim newelement As XmlElement = doc.CreateElement(childname)
        ' Both writing and parsing use the invariant culture, so the stored text reads back the
        ' same whatever the machine's regional settings.
        newelement.InnerText = child.ToString(CultureInfo.InvariantCulture)
        parent.AppendChild(newelement)
    End Sub
    ''' <summary>
    ''' Text outside the type's range fails TryParse and gives the default; for example, "300" for a
    ''' Byte returns defaultvalue.
    ''' </summary>
    Public Shared Function LoadElement_Byte(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As Byte = 0) As Byte
        Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
        Dim result As Byte
        If node IsNot Nothing Then
            ' NumberStyles.Any admits surrounding whitespace, a sign and a decimal point followed
            ' only by zeros. So " 12 " and "12.0" both read as 12, while "12.5" fails and returns
            ' the default.
            If Byte.TryParse(node.InnerText, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                Return result
            Else
                Return defaultvalue
            End If
        Else
            Return defaultvalue
        End If
    End Function
    ''' <summary>
    ''' Uses the same name order and fallback as the Boolean list reader, with the Byte parsing of
    ''' the single-name reader.
    ''' </summary>
    Public Shared Function LoadElement_Byte(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As Byte = 0) As Byte
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
                Dim result As Byte
                If node IsNot Nothing Then
                    If Byte.TryParse(node.InnerText, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                        Return result
                    End If
                End If
            Next
        End If
        Return defaultvalue
    End Function

    'SByte
    Public Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, child As SByte, childname As String)
        Dim newelement As XmlElement = doc.CreateElement(childname)
        ' Negative values get the invariant minus sign, which the invariant parse in the readers
        ' accepts.
        newelement.InnerText = child.ToString(CultureInfo.InvariantCulture)
        parent.AppendChild(newelement)
    End Sub
    ''' <summary>
    ''' The accepted range is -128 to 127; "200", for example, gives the default.
    ''' </summary>
    Public Shared Function LoadElement_SByte(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As SByte = 0) As SByte
        Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
        Dim result As SByte
        If node IsNot Nothing Then
            If SByte.TryParse(node.InnerText, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                Return result
            Else
                Return defaultvalue
            End If
        Else
            Return defaultvalue
        End If
    End Function
    Public Shared Function LoadElement_SByte(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As SByte = 0) As SByte
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
                Dim result As SByte
                If node IsNot Nothing Then
                    If SByte.TryParse(node.InnerText, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                        Return result
                    End If
                End If
            Next
        End If
        Return defaultvalue
    End Function

    'Short
    Public Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, child As Short, childname As String)
        Dim newelement As XmlElement = doc.CreateElement(childname)
        newelement.InnerText = child.ToString(CultureInfo.InvariantCulture)
        parent.AppendChild(newelement)
    End Sub
    ''' <summary>
    ''' Blank or whitespace-only text fails TryParse, so an empty element returns defaultvalue just
    ''' like a missing one.
    ''' </summary>
    Public Shared Function LoadElement_Short(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As Short = 0) As Short
        Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
        Dim result As Short
        If node IsNot Nothing Then
            If Short.TryParse(node.InnerText, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                Return result
            Else
                Return defaultvalue
            End If
        Else
            Return defaultvalue
        End If
    End Function
    Public Shared Function LoadElement_Short(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As Short = 0) As Short
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
                Dim result As Short
                If node IsNot Nothing Then
                    If Short.TryParse(node.InnerText, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                        Return result
                    End If
                End If
            Next
        End If
        Return defaultvalue
    End Function

    'UShort
    Public Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, child As UShort, childname As String)
        Dim newelement As XmlElement = doc.CreateElement(childname)
        newelement.InnerText = child.ToString(CultureInfo.InvariantCulture)
        parent.AppendChild(newelement)
    End Sub
    ''' <summary>
    ''' Negative text such as "-1" fails the unsigned parse and returns the default rather than
    ''' wrapping around.
    ''' </summary>
    Public Shared Function LoadElement_UShort(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As UShort = 0) As UShort
        Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
        Dim result As UShort
        If node IsNot Nothing Then
            If UShort.TryParse(node.InnerText, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                Return result
            Else
                Return defaultvalue
            End If
        Else
            Return defaultvalue
        End If
    End Function
    Public Shared Function LoadElement_UShort(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As UShort = 0) As UShort
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
                Dim result As UShort
                If node IsNot Nothing Then
                    If UShort.TryParse(node.InnerText, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                        Return result
                    End If
                End If
            Next
        End If
        Return defaultvalue
    End Function

    'Integer
    Public Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, child As Integer, childname As String)
        Dim newelement As XmlElement = doc.CreateElement(childname)
        newelement.InnerText = child.ToString(CultureInfo.InvariantCulture)
        parent.AppendChild(newelement)
    End Sub
    ''' <summary>
    ''' Because of NumberStyles.Any, grouped text such as "1,234" reads as 1234, and "(5)" reads as
    ''' -5.
    ''' </summary>
    Public Shared Function LoadElement_Integer(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As Integer = 0) As Integer
        Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
        Dim result As Integer
        If node IsNot Nothing Then
            If Int32.TryParse(node.InnerText, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                Return result
            Else
                Return defaultvalue
            End If
        Else
            Return defaultvalue
        End If
    End Function
    ''' <summary>
    ''' The first listed name whose text parses as an Integer wins; if none does, the default is
    ''' returned.
    ''' </summary>
    Public Shared Function LoadElement_Integer(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As Integer = 0) As Integer
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
                Dim result As Integer
                If node IsNot Nothing Then
                    If Int32.TryParse(node.InnerText, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                        Return result
                    End If
                End If
            Next
        End If
        Return defaultvalue
    End Function

    'UInteger
    Public Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, child As UInteger, childname As String)
        Dim newelement As XmlElement = doc.CreateElement(childname)
        newelement.InnerText = child.ToString(CultureInfo.InvariantCulture)
        parent.AppendChild(newelement)
    End Sub
    ''' <summary>
    ''' Values above Integer.MaxValue round-trip because writing and parsing both use the unsigned
    ''' type; negative text falls back to the default.
    ''' </summary>
    Public Shared Function LoadElement_UInteger(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As UInteger = 0) As UInteger
        Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
        Dim result As UInteger
        If node IsNot Nothing Then
            If UInteger.TryParse(node.InnerText, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                Return result
            Else
                Return defaultvalue
            End If
        Else
            Return defaultvalue
        End If
    End Function
    Public Shared Function LoadElement_UInteger(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As UInteger = 0) As UInteger
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
                Dim result As UInteger
                If node IsNot Nothing Then
                    If UInteger.TryParse(node.InnerText, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                        Return result
                    End If
                End If
            Next
        End If
        Return defaultvalue
    End Function

    'Single
    Public Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, child As Single, childname As String)
        ' With the invariant culture the decimal separator is always a point. NaN and infinities
        ' are written as "NaN", "Infinity" and "-Infinity", which the invariant parse reads back.
        Dim newelement As XmlElement = doc.CreateElement(childname)
        newelement.InnerText = child.ToString(CultureInfo.InvariantCulture)
        parent.AppendChild(newelement)
    End Sub
    ''' <summary>
    ''' The default is NaN, so callers can tell a missing or unreadable value from a stored zero by
    ''' testing Single.IsNaN.
    ''' </summary>
    Public Shared Function LoadElement_Single(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As Single = Single.NaN) As Single
        Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
        If node IsNot Nothing Then
            Dim result As Single
            Dim value As String = node.InnerText
            ' Normalizing first lets text with a comma as decimal separator parse as intended.
            ' "3,5" becomes "3.5"; without this, NumberStyles.Any would take the comma as a group
            ' separator and read 35.
            KeepLastSeparator(value)
            If Single.TryParse(value, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                Return result
            Else
                Return defaultvalue
            End If
        Else
            Return defaultvalue
        End If
    End Function
    ''' <summary>
    ''' Each candidate text is normalized separately before parsing, and the first name that parses
    ''' wins.
    ''' </summary>
    Public Shared Function LoadElement_Single(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As Single = Single.NaN) As Single
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
                If node IsNot Nothing Then
                    Dim result As Single
                    Dim value As String = node.InnerText
                    KeepLastSeparator(value)
                    If Single.TryParse(value, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                        Return result
                    End If
                End If
            Next
        End If
        Return defaultvalue
    End Function

    'Double
    Public Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, child As Double, childname As String)
        ' Writes with a point as decimal separator, matching what the invariant parse in the
        ' readers expects.
        Dim newelement As XmlElement = doc.CreateElement(childname)
        newelement.InnerText = child.ToString(CultureInfo.InvariantCulture)
        parent.AppendChild(newelement)
    End Sub
    ''' <summary>
    ''' NaN is the default here too, so a missing value can be detected with Double.IsNaN.
    ''' </summary>
    Public Shared Function LoadElement_Double(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As Double = Double.NaN) As Double
        Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
        If node IsNot Nothing Then
            Dim result As Double
            Dim value As String = node.InnerText
            ' "1.234,5" is turned into "1234.5" before parsing; see KeepLastSeparator.
            KeepLastSeparator(value)
            If Double.TryParse(value, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                Return result
            Else
                Return defaultvalue
            End If
        Else
            Return defaultvalue
        End If
    End Function
    Public Shared Function LoadElement_Double(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As Double = Double.NaN) As Double
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
                If node IsNot Nothing Then
                    Dim result As Double
                    Dim value As String = node.InnerText
                    ' Normalization happens per candidate name, so one unreadable entry does not
                    ' affect the next.
                    KeepLastSeparator(value)
                    If Double.TryParse(value, Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                        Return result
                    End If
                End If
            Next
        End If
        Return defaultvalue
    End Function

    'Date
    Public Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, childdate As Date, childname As String)
        Dim newelement As XmlElement = doc.CreateElement(childname)
        ' Stores "[D]" followed by year, month, day, hour, minute and second, separated by commas
        ' and without zero padding. Milliseconds and the Kind are not stored, so a reloaded value
        ' can lose its sub-second part.
        Dim value As String = "[D],"
        value &= childdate.Year.ToString()
        value &= ","
        value &= childdate.Month.ToString()
        value &= ","
        value &= childdate.Day.ToString()
        value &= ","
        value &= childdate.Hour.ToString()
        value &= ","
        value &= childdate.Minute.ToString()
        value &= ","
        value &= childdate.Second.ToString()
        newelement.InnerText = value
        parent.AppendChild(newelement)
    End Sub
    ''' <summary>
    ''' The default Nothing is Date.MinValue. Text starting with [D] is read as the custom form
    ''' written by AppendChild, and any other non-blank text goes to Date.TryParse.
    ''' </summary>
    Public Shared Function LoadElement_Date(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As Date = Nothing) As Date
        Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
        If node IsNot Nothing Then
            Dim result As Date
            ' The length check comes before Substring, which would throw on text shorter than
            ' three characters.
            If Not String.IsNullOrWhiteSpace(node.InnerText) AndAlso node.InnerText.Length >= 3 AndAlso node.InnerText.Substring(0, 3) = "[D]" Then
                Try
                    ' Fields are positional: index 0 holds the [D] tag and indexes 1 to 6 the
                    ' components. Fewer than seven parts makes an index throw, and the Catch turns
                    ' that into the default.
                    Dim datex As String() = node.InnerText.Split(","c)
                    Dim intyear As Integer
                    ' TryParse results are not checked, so an unreadable field stays 0. A zero
                    ' month or day then makes the Date constructor throw, which ends in the
                    ' default, while an unreadable hour, minute or second silently becomes 0.
                    Integer.TryParse(datex(1), intyear)
                    Dim intmonth As Integer
                    Integer.TryParse(datex(2), intmonth)
                    Dim intday As Integer
                    Integer.TryParse(datex(3), intday)
                    Dim inthour As Integer
                    Integer.TryParse(datex(4), inthour)
                    Dim intmin As Integer
                    Integer.TryParse(datex(5), intmin)
                    Dim intsec As Integer
                    Integer.TryParse(datex(6), intsec)
                    ' The constructor also throws for impossible combinations such as day 31 in a
                    ' 30-day month, again giving the default. The result has an unspecified Kind.
                    result = New Date(intyear, intmonth, intday, inthour, intmin, intsec)
                    Return result
                Catch ex As Exception
                    Return defaultvalue
                End Try
            Else
                ' Date.TryParse uses the current culture, so the same plain text can parse
                ' differently, or fail, on machines with other regional settings.
                If Date.TryParse(node.InnerText, result) Then
                    Return result
                Else
                    Return defaultvalue
                End If
            End If
        Else
            Return defaultvalue
        End If
    End Function
    Public Shared Function LoadElement_Date(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As Date = Nothing) As Date
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
                If node IsNot Nothing Then
                    Dim result As Date
                    ' A missing element, a malformed [D] value or unparsable plain text moves on
                    ' to the next name.
                    If Not String.IsNullOrWhiteSpace(node.InnerText) AndAlso node.InnerText.Length >= 3 AndAlso node.InnerText.Substring(0, 3) = "[D]" Then
                        ' An exception while rebuilding a [D] value is swallowed so the loop can
                        ' continue with the next name.
                        Try
                            Dim datex As String() = node.InnerText.Split(","c)
                            Dim intyear As Integer
                            Integer.TryParse(datex(1), intyear)
                            Dim intmonth As Integer
                            Integer.TryParse(datex(2), intmonth)
                            Dim intday As Integer
                            Integer.TryParse(datex(3), intday)
                            Dim inthour As Integer
                            Integer.TryParse(datex(4), inthour)
                            Dim intmin As Integer
                            Integer.TryParse(datex(5), intmin)
                            Dim intsec As Integer
                            Integer.TryParse(datex(6), intsec)
                            result = New Date(intyear, intmonth, intday, inthour, intmin, intsec)
                            Return result
                        Catch ex As Exception
                        End Try
                    Else
                        ' Plain text is parsed with the current culture, as in the single-name
                        ' reader.
                        If Date.TryParse(node.InnerText, result) Then
                            Return result
                        End If
                    End If
                End If
            Next
        End If
        Return defaultvalue
    End Function

    'String & Object
    Public Shared Sub AppendChild(ByRef doc As XmlDocument, ByRef parent As XmlElement, child As Object, childname As String)
        ' This overload receives strings and other values that bind to Object. A null child still
        ' produces an element, only an empty one, which LoadElement_String then reads back as an
        ' empty string rather than Nothing.
        Dim newelement As XmlElement = doc.CreateElement(childname)
        If child IsNot Nothing Then
            If TypeOf child Is String Then
                newelement.InnerText = CType(child, String)
            Else
                ' Non-string values rely on their own ToString, which for numbers and dates
                ' follows the current culture, unlike the typed overloads above.
                newelement.InnerText = child.ToString()
            End If
        End If
        parent.AppendChild(newelement)
    End Sub
    ''' <summary>
    ''' Unlike the typed readers, this one never parses, so any existing element counts as a value.
    ''' </summary>
    Public Shared Function LoadElement_String(ByRef parentnode As XmlElement, childnodename As String, Optional defaultvalue As String = Nothing) As String
        Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
        If node IsNot Nothing Then
            ' Returns the element's text even when it is empty, so the default applies only when
            ' the element is absent. InnerText also joins the text of all descendants.
            Return node.InnerText
        Else
            Return defaultvalue
        End If
    End Function
    Public Shared Function LoadElement_String(ByRef parentnode As XmlElement, childnodenames() As String, Optional defaultvalue As String = Nothing) As String
        If childnodenames IsNot Nothing Then
            For Each childnodename In childnodenames
                Dim node As XmlNode = GetXmlChildNode(parentnode, childnodename)
                If node IsNot Nothing Then
                    ' The first name that exists wins, even with empty text, whereas the typed
                    ' list readers skip text that fails to parse.
                    Return node.InnerText
                End If
            Next
        End If
        Return defaultvalue
    End Function

    'Helper Functions
    Public Shared Sub KeepLastSeparator(ByRef strvalue As String)
        ' Treats the last comma or point as the decimal separator and drops every earlier one.
        ' Commas become points, then every point except the last is removed. A single separator is
        ' always taken as decimal, so "1,000" becomes "1.000" and parses as 1. Null or blank input
        ' is left unchanged, and because the parameter is ByRef the caller's string is replaced in
        ' place.
        If Not String.IsNullOrWhiteSpace(strvalue) Then
            If strvalue.Contains(",") Then
                strvalue = strvalue.Replace(",", ".")
            End If

            If strvalue.Contains(".") Then
                ' Example: "1.234,56" has become "1.234.56", and the last point is at index 5.
                Dim lastpointposition As Integer = strvalue.LastIndexOf(".")

                Dim fuse As String = ""
                ' A point at index 0 leaves nothing before it, so ".5" passes through as ".5".
                If lastpointposition > 0 Then
                    fuse = strvalue.Substring(0, lastpointposition)
                End If

                ' Continuing the example, the prefix "1.234" loses its point, giving "1234" &
                ' ".56" = "1234.56".
                strvalue = fuse.Replace(".", "") & strvalue.Substring(lastpointposition)
            End If
        End If
    End Sub

End Class
