''' <summary>
''' Shared helpers that write simple values as child elements of an XML element and read them back
''' with typed parsing. Every reader goes through GetNode, which evaluates the child name as an
''' XPath relative to the parent and takes the first match. A missing node, or text that fails the
''' type's TryParse, yields the caller's default. Each reader has a second overload that takes
''' several names and tries them in order, returning the first value that both exists and parses, so
''' a setting can be read under fallback names. Dates are written as comma-separated fields after an
''' ADS prefix and are read back in that form or, without the prefix, through DateTime.TryParse.
''' </summary>
Public Class XmlUtilities

#Region "XML write nodes"

    ''' <summary>
    ''' Writes strings as they are, other objects through ToString, and Nothing as an empty element.
    ''' InnerText escapes markup characters, so the text never turns into child elements.
    ''' </summary>
    Public Shared Sub AppendChild(ByRef doc As Xml.XmlDocument, ByRef parent As Xml.XmlElement,
                                  ByVal child As Object, ByVal childname As String)

        Dim xmlChild As Xml.XmlElement = doc.CreateElement(childname)

        If child IsNot Nothing Then

            If TypeOf child Is String Then
                xmlChild.InnerText = CStr(child)
            Else
                xmlChild.InnerText = child.ToString()
            End If

        End If

        parent.AppendChild(xmlChild)

    End Sub

#End Region

#Region "XML load nodes as string"

    ''' <summary>
    ''' The name is handed to SelectSingleNode, so it is an XPath expression: a plain name picks the
    ''' first direct child with that name, while a path such as a/b reaches deeper.
    ''' </summary>
    Private Shared Function GetNode(ByRef parentnode As Xml.XmlElement,
                           ByVal childnodename As String) As Xml.XmlNode

        If parentnode Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(childnodename) Then Return Nothing

        Return parentnode.SelectSingleNode(childnodename)

    End Function
    ''' <summary>
    ''' Returns the text of the first matching child, including an empty string for an empty
    ''' element; only a missing node gives defaultvalue.
    ''' </summary>
    Public Shared Function LoadElement_String(ByRef parentnode As Xml.XmlElement,
                                          ByVal childnodename As String,
                                          Optional ByVal defaultvalue As String = Nothing) As String

        Dim node As Xml.XmlNode = GetNode(parentnode, childnodename)

        If node IsNot Nothing Then Return node.InnerText
        Return defaultvalue

    End Function
    ''' <summary>
    ''' Names are tried in order, and the first node that exists wins even when its text is empty; a
    ''' Nothing or empty array returns defaultvalue.
    ''' </summary>
    Public Shared Function LoadElement_String(ByRef parentnode As Xml.XmlElement,
                                          ByVal childnodenames As String(),
                                          Optional ByVal defaultvalue As String = Nothing) As String

        If childnodenames IsNot Nothing Then

            For Each nodename As String In childnodenames

                Dim node As Xml.XmlNode = GetNode(parentnode, nodename)
                If node IsNot Nothing Then Return node.InnerText

            Next

        End If

        Return defaultvalue

    End Function

#End Region

#Region "XML load nodes as boolean"

    ''' <summary>
    ''' Boolean.TryParse accepts only True or False text, case-insensitively and with surrounding
    ''' spaces, so 1 or yes falls back to defaultvalue, which is False when omitted.
    ''' </summary>
    Public Shared Function LoadElement_Boolean(ByRef parentnode As Xml.XmlElement,
                                          ByVal childnodename As String,
                                          Optional ByVal defaultvalue As Boolean = Nothing) As Boolean

        Dim node As Xml.XmlNode = GetNode(parentnode, childnodename)
        Dim value As Boolean

        If node IsNot Nothing AndAlso
           Boolean.TryParse(node.InnerText, value) Then Return value

        Return defaultvalue

    End Function
    ''' <summary>
    ''' Unlike the string overload, a node whose text does not parse is skipped and the next name is
    ''' tried.
    ''' </summary>
    Public Shared Function LoadElement_Boolean(ByRef parentnode As Xml.XmlElement,
                          ByVal childnodenames As String(),
                          Optional ByVal defaultvalue As Boolean = Nothing) As Boolean

        If childnodenames IsNot Nothing Then

            For Each nodename As String In childnodenames

                Dim node As Xml.XmlNode = GetNode(parentnode, nodename)
                Dim value As Boolean
                If node IsNot Nothing AndAlso
                   Boolean.TryParse(node.InnerText, value) Then Return value

            Next

        End If

        Return defaultvalue

    End Function

#End Region

#Region "XML load nodes as number"

    ''' <summary>
    ''' Out-of-range text fails the parse instead of wrapping: 256 or -1 returns defaultvalue, which
    ''' is 0 when omitted.
    ''' </summary>
    Public Shared Function LoadElement_Byte(ByRef parentnode As Xml.XmlElement,
                                       ByVal childnodename As String,
                                       Optional ByVal defaultvalue As Byte = Nothing) As Byte

        Dim node As Xml.XmlNode = GetNode(parentnode, childnodename)
        Dim value As Byte

        If node IsNot Nothing AndAlso
           Byte.TryParse(node.InnerText, value) Then Return value

        Return defaultvalue

    End Function
    ''' <summary>
    ''' Same first-that-parses rule as the other list overloads; an earlier name holding 0 still
    ''' wins over a later name.
    ''' </summary>
    Public Shared Function LoadElement_Byte(ByRef parentnode As Xml.XmlElement,
                       ByVal childnodenames As String(),
                       Optional ByVal defaultvalue As Byte = Nothing) As Byte

        If childnodenames IsNot Nothing Then

            For Each nodename As String In childnodenames

                Dim node As Xml.XmlNode = GetNode(parentnode, nodename)
                Dim value As Byte
                If node IsNot Nothing AndAlso
                   Byte.TryParse(node.InnerText, value) Then Return value

            Next

        End If

        Return defaultvalue

    End Function

    ''' <summary>
    ''' Accepts -128 to 127, so text 200 returns defaultvalue.
    ''' </summary>
    Public Shared Function LoadElement_SByte(ByRef parentnode As Xml.XmlElement,
                                     ByVal childnodename As String,
                                     Optional ByVal defaultvalue As SByte = Nothing) As SByte

        Dim node As Xml.XmlNode = GetNode(parentnode, childnodename)
        Dim value As SByte

        If node IsNot Nothing AndAlso
           SByte.TryParse(node.InnerText, value) Then Return value

        Return defaultvalue

    End Function
    ''' <summary>
    ''' The search stops at the first name whose text fits the SByte range.
    ''' </summary>
    Public Shared Function LoadElement_SByte(ByRef parentnode As Xml.XmlElement,
                                             ByVal childnodenames As String(),
                                             Optional ByVal defaultvalue As SByte = Nothing) As SByte

        If childnodenames IsNot Nothing Then

            For Each nodename As String In childnodenames

                Dim node As Xml.XmlNode = GetNode(parentnode, nodename)
                Dim value As SByte
                If node IsNot Nothing AndAlso
                   SByte.TryParse(node.InnerText, value) Then Return value

            Next

        End If

        Return defaultvalue

    End Function

    ''' <summary>
    ''' The Short range is -32768 to 32767, so text 40000 returns defaultvalue.
    ''' </summary>
    Public Shared Function LoadElement_Short(ByRef parentnode As Xml.XmlElement,
                                       ByVal childnodename As String,
                                       Optional ByVal defaultvalue As Short = Nothing) As Short

        Dim node As Xml.XmlNode = GetNode(parentnode, childnodename)
        Dim value As Short

        If node IsNot Nothing AndAlso
           Short.TryParse(node.InnerText, value) Then Return value

        Return defaultvalue

    End Function
    ''' <summary>
    ''' The search stops at the first name whose text fits the Short range.
    ''' </summary>
    Public Shared Function LoadElement_Short(ByRef parentnode As Xml.XmlElement,
                       ByVal childnodenames As String(),
                       Optional ByVal defaultvalue As Short = Nothing) As Short

        If childnodenames IsNot Nothing Then

            For Each nodename As String In childnodenames

                Dim node As Xml.XmlNode = GetNode(parentnode, nodename)
                Dim value As Short
                If node IsNot Nothing AndAlso
                   Short.TryParse(node.InnerText, value) Then Return value

            Next

        End If

        Return defaultvalue

    End Function

    ''' <summary>
    ''' UShort rejects a leading minus sign, so -5 returns defaultvalue while 65535 parses.
    ''' </summary>
    Public Shared Function LoadElement_UShort(ByRef parentnode As Xml.XmlElement,
                                        ByVal childnodename As String,
                                        Optional ByVal defaultvalue As UShort = Nothing) As UShort

        Dim node As Xml.XmlNode = GetNode(parentnode, childnodename)
        Dim value As UShort

        If node IsNot Nothing AndAlso
           UShort.TryParse(node.InnerText, value) Then Return value

        Return defaultvalue

    End Function
    ''' <summary>
    ''' The search stops at the first name whose text parses as an unsigned 16-bit value.
    ''' </summary>
    Public Shared Function LoadElement_UShort(ByRef parentnode As Xml.XmlElement,
                       ByVal childnodenames As String(),
                       Optional ByVal defaultvalue As UShort = Nothing) As UShort

        If childnodenames IsNot Nothing Then

            For Each nodename As String In childnodenames

                Dim node As Xml.XmlNode = GetNode(parentnode, nodename)
                Dim value As UShort
                If node IsNot Nothing AndAlso
                   UShort.TryParse(node.InnerText, value) Then Return value

            Next

        End If

        Return defaultvalue

    End Function

    ''' <summary>
    ''' Integer parsing allows surrounding whitespace and a leading sign but no thousands separator,
    ''' so text 1,000 returns defaultvalue.
    ''' </summary>
    Public Shared Function LoadElement_Integer(ByRef parentnode As Xml.XmlElement,
                                     ByVal childnodename As String,
                                     Optional ByVal defaultvalue As Integer = Nothing) As Integer

        Dim node As Xml.XmlNode = GetNode(parentnode, childnodename)
        Dim value As Integer

        If node IsNot Nothing AndAlso
           Integer.TryParse(node.InnerText, value) Then Return value

        Return defaultvalue

    End Function
    ''' <summary>
    ''' The search stops at the first name that parses; a later name is never read once an earlier
    ''' one succeeds, even with value 0.
    ''' </summary>
    Public Shared Function LoadElement_Integer(ByRef parentnode As Xml.XmlElement,
                                             ByVal childnodenames As String(),
                                             Optional ByVal defaultvalue As Integer = Nothing) As Integer

        If childnodenames IsNot Nothing Then

            For Each nodename As String In childnodenames

                Dim node As Xml.XmlNode = GetNode(parentnode, nodename)
                Dim value As Integer
                If node IsNot Nothing AndAlso
                   Integer.TryParse(node.InnerText, value) Then Return value

            Next

        End If

        Return defaultvalue

    End Function

    ''' <summary>
    ''' A negative value such as -1 fails the unsigned parse and returns defaultvalue instead of
    ''' wrapping to a large number.
    ''' </summary>
    Public Shared Function LoadElement_UInteger(ByRef parentnode As Xml.XmlElement,
                                            ByVal childnodename As String,
                                            Optional ByVal defaultvalue As UInteger = Nothing) As UInteger

        Dim node As Xml.XmlNode = GetNode(parentnode, childnodename)
        Dim value As UInteger

        If node IsNot Nothing AndAlso
           UInteger.TryParse(node.InnerText, value) Then Return value

        Return defaultvalue

    End Function
    ''' <summary>
    ''' The search stops at the first name whose text parses as an unsigned 32-bit value.
    ''' </summary>
    Public Shared Function LoadElement_UInteger(ByRef parentnode As Xml.XmlElement,
                                             ByVal childnodenames As String(),
                                             Optional ByVal defaultvalue As UInteger = Nothing) As UInteger

        If childnodenames IsNot Nothing Then

            For Each nodename As String In childnodenames

                Dim node As Xml.XmlNode = GetNode(parentnode, nodename)
                Dim value As UInteger
                If node IsNot Nothing AndAlso
                   UInteger.TryParse(node.InnerText, value) Then Return value

            Next

        End If

        Return defaultvalue

    End Function

    ''' <summary>
    ''' The default is NaN rather than zero, so a caller can tell a missing or unparsable value from
    ''' a stored 0 by using Single.IsNaN. Parsing follows the current culture: under a comma-decimal
    ''' culture, text 1.5 is read as 15 because the period is taken as a thousands separator.
    ''' </summary>
    Public Shared Function LoadElement_Single(ByRef parentnode As Xml.XmlElement,
                                           ByVal childnodename As String,
                                           Optional ByVal defaultvalue As Single = Single.NaN) As Single

        Dim node As Xml.XmlNode = GetNode(parentnode, childnodename)
        Dim value As Single

        If node IsNot Nothing AndAlso
           Single.TryParse(node.InnerText, value) Then Return value

        Return defaultvalue

    End Function
    ''' <summary>
    ''' Unparsable text under one name moves on to the next; the NaN default is returned only when
    ''' every name fails.
    ''' </summary>
    Public Shared Function LoadElement_Single(ByRef parentnode As Xml.XmlElement,
                                              ByVal childnodenames As String(),
                                              Optional ByVal defaultvalue As Single = Single.NaN) As Single

        If childnodenames IsNot Nothing Then

            For Each nodename As String In childnodenames

                Dim node As Xml.XmlNode = GetNode(parentnode, nodename)
                Dim value As Single
                If node IsNot Nothing AndAlso
                   Single.TryParse(node.InnerText, value) Then Return value

            Next

        End If

        Return defaultvalue

    End Function

    ''' <summary>
    ''' Same NaN default and culture-dependent parsing as LoadElement_Single; test the result with
    ''' Double.IsNaN, since NaN never compares equal to itself.
    ''' </summary>
    Public Shared Function LoadElement_Double(ByRef parentnode As Xml.XmlElement,
                                        ByVal childnodename As String,
                                        Optional ByVal defaultvalue As Double = Double.NaN) As Double

        Dim node As Xml.XmlNode = GetNode(parentnode, childnodename)
        Dim value As Double

        If node IsNot Nothing AndAlso
           Double.TryParse(node.InnerText, value) Then Return value

        Return defaultvalue

    End Function
    ''' <summary>
    ''' Unparsable text under one name moves on to the next; the NaN default is returned only when
    ''' every name fails.
    ''' </summary>
    Public Shared Function LoadElement_Double(ByRef parentnode As Xml.XmlElement,
                                              ByVal childnodenames As String(),
                                              Optional ByVal defaultvalue As Double = Double.NaN) As Double

        If childnodenames IsNot Nothing Then

            For Each nodename As String In childnodenames

                Dim node As Xml.XmlNode = GetNode(parentnode, nodename)
                Dim value As Double
                If node IsNot Nothing AndAlso
                   Double.TryParse(node.InnerText, value) Then Return value

            Next

        End If

        Return defaultvalue

    End Function

#End Region

#Region "XML write nodes DateTime"

    ''' <summary>
    ''' Fields are written without zero padding, and milliseconds and DateTimeKind are dropped:
    ''' minute 7 is written as 7, and a value at 500 ms reads back at the whole second.
    ''' </summary>
    Public Shared Sub AppendChild(ByRef doc As Xml.XmlDocument,
                                  ByRef parent As Xml.XmlElement,
                                  ByVal childdate As DateTime,
                                  ByVal childname As String)

        Dim xmlChild As Xml.XmlElement = doc.CreateElement(childname)

        Dim str As String = "ADS,"             'ADS,2014,12,28,14,39,57
        str &= childdate.Year.ToString & ","
        str &= childdate.Month.ToString & ","
        str &= childdate.Day.ToString & ","
        str &= childdate.Hour.ToString & ","
        str &= childdate.Minute.ToString & ","
        str &= childdate.Second.ToString
        xmlChild.InnerText = str

        parent.AppendChild(xmlChild)

    End Sub

#End Region

#Region "XML load nodes as DateTime"

    ''' <summary>
    ''' Chooses the parser by prefix: text starting with ADS, compared ordinally and so
    ''' case-sensitively, is split on commas, and anything else goes through DateTime.TryParse with
    ''' the current culture. The omitted default is DateTime.MinValue.
    ''' </summary>
    Public Shared Function LoadElement_Date(ByRef parentnode As Xml.XmlElement,
                                            ByVal childnodename As String,
                                            Optional ByVal defaultvalue As DateTime = Nothing) As DateTime
        Dim xmlNode As Xml.XmlNode = GetNode(parentnode, childnodename)

        If xmlNode Is Nothing Then Return defaultvalue

        Dim isnew As Boolean = False

        ' Blank text is treated as the older form, where TryParse fails and defaultvalue is
        ' returned.
        If Not String.IsNullOrWhiteSpace(xmlNode.InnerText) Then
            If xmlNode.InnerText.StartsWith("ADS", StringComparison.Ordinal) Then
                isnew = True
            End If
        End If

        If Not isnew Then   '---------------- The old way of storing datetime values----------------------

            Dim value As DateTime

            If DateTime.TryParse(xmlNode.InnerText, value) Then
                Return value
            Else
                Return defaultvalue
            End If

        Else

            Try

                ' Fields 1 to 6 are year, month, day, hour, minute and second; field 0 is the
                ' prefix, and any fields past the seventh are ignored. A field that fails to parse
                ' stays 0, so a bad month makes the DateTime constructor throw, and fewer than
                ' seven fields throw on indexing; both cases land in the Catch.
                Dim parts As String() = xmlNode.InnerText.Split(","c)
                Dim y, m, d, h, n, s As Integer
                Integer.TryParse(parts(1), y)
                Integer.TryParse(parts(2), m)
                Integer.TryParse(parts(3), d)
                Integer.TryParse(parts(4), h)
                Integer.TryParse(parts(5), n)
                Integer.TryParse(parts(6), s)
                ' The result has DateTimeKind.Unspecified, whatever Kind the written value had.
                Return New DateTime(y, m, d, h, n, s)

            Catch ex As Exception
                Return defaultvalue
            End Try

        End If

    End Function
    ''' <summary>
    ''' Unlike the single-name overload, text that fails either parser moves on to the next name
    ''' instead of returning defaultvalue at once.
    ''' </summary>
    Public Shared Function LoadElement_Date(ByRef parentnode As Xml.XmlElement,
                                            ByVal childnodenames As String(),
                                            Optional ByVal defaultvalue As DateTime = Nothing) As DateTime

        If childnodenames IsNot Nothing Then

            For Each nodename As String In childnodenames

                Dim xmlNode As Xml.XmlNode = GetNode(parentnode, nodename)
                If xmlNode Is Nothing Then Continue For

                Dim isnew As Boolean = False

                If Not String.IsNullOrWhiteSpace(xmlNode.InnerText) Then
                    If xmlNode.InnerText.StartsWith("ADS", StringComparison.Ordinal) Then
                        isnew = True
                    End If
                End If

                If Not isnew Then   '---------------- The old way of storing datetime values----------------------

                    Dim value As DateTime

                    If DateTime.TryParse(xmlNode.InnerText, value) Then
                        Return value
                    End If

                Else

                    Try

                        Dim parts As String() = xmlNode.InnerText.Split(","c)
                        Dim y, m, d, h, n, s As Integer
                        Integer.TryParse(parts(1), y)
                        Integer.TryParse(parts(2), m)
                        Integer.TryParse(parts(3), d)
                        Integer.TryParse(parts(4), h)
                        Integer.TryParse(parts(5), n)
                        Integer.TryParse(parts(6), s)
                        Return New DateTime(y, m, d, h, n, s)

                    Catch ex As Exception
                        ' A failed ADS parse falls through to the next name.
                    End Try

                End If


            Next

        End If

        ' Reached when the array is Nothing or empty, or when no name yielded a valid date.
        Return defaultvalue

    End Function

#End Region

End Class
