Imports System.Xml
Namespace App.SensorConfig
''' <summary>
''' Shared read and write helpers for single values. Getters return the given default when the
''' element is missing or its text does not parse.
''' </summary>
Friend Class XmlValueHelper

    ''' <summary>
    ''' Function adds xmlelement to XmlDocument
    ''' </summary>
    ''' <param name="X_XmlDoc"></param>
    ''' <param name="X_XmlElm"></param>
    ''' <param name="val_to_add"></param>
    ''' <param name="node_xpath"></param>
    ''' <remarks></remarks>
    Friend Shared Sub AppendValueElement(ByRef X_XmlDoc As XmlDocument, ByRef X_XmlElm As XmlElement, ByVal val_to_add As Object, ByVal node_xpath As String)
        ' A Nothing value still appends an empty element. GetString then returns an empty string,
        ' not its default.
        Dim xn As XmlElement = X_XmlDoc.CreateElement(node_xpath)
        If Not val_to_add Is Nothing Then
            If TypeOf (val_to_add) Is String Then
                xn.InnerText = val_to_add
            Else
                ' ToString and the TryParse calls below both use the current culture, so values
                ' read back only under the same culture. Under a comma-decimal culture 1.5 is
                ' written as 1,5.
                xn.InnerText = val_to_add.ToString()
            End If
        End If
        X_XmlElm.AppendChild(xn)
    End Sub

    ''' <summary>
    ''' Function takes currentXPath from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="currentXmlNode"></param>
    ''' <param name="CurrentXPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ReadValue(ByRef currentXmlNode As XmlElement, ByVal CurrentXPath As String) As XmlNode
        ' A null node or blank path yields Nothing, so each getter falls back to its default.
        If currentXmlNode Is Nothing OrElse String.IsNullOrWhiteSpace(CurrentXPath) Then
            Return Nothing
        End If
        Return currentXmlNode.SelectSingleNode(CurrentXPath)
    End Function

    ''' <summary>
    ''' Function gets String from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPath"></param>
    ''' <param name="Def"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetString(ByRef CurrentXmlNode As XmlElement, ByVal XPath As String, Optional ByVal Def As String = Nothing) As String
        ' A present but empty element returns an empty string; Def is used only when the element
        ' is missing.
        Dim xNode As XmlNode = ReadValue(CurrentXmlNode, XPath)
        If Not xNode Is Nothing Then
            GetString = xNode.InnerText
        Else
            Return Def
        End If
    End Function

    ''' <summary>
    ''' Function gets String from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPaths"></param>
    ''' <param name="Def"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetStringFromAny(ByRef CurrentXmlNode As XmlElement, ByVal XPaths() As String, Optional ByVal Def As String = Nothing) As String
        ' Paths are tried in order, and the first one present wins even if its text is empty.
        If Not XPaths Is Nothing Then
            For Each XPath As String In XPaths
                Dim xNode As XmlNode = ReadValue(CurrentXmlNode, XPath)
                If Not xNode Is Nothing Then
                    Return xNode.InnerText
                End If
            Next
        End If
        Return Def
    End Function

    ''' <summary>
    ''' Function gets Boolean from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPath"></param>
    ''' <param name="Def"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetBool(ByRef CurrentXmlNode As XmlElement, ByVal XPath As String, Optional ByVal Def As Boolean = False) As Boolean
        ' Boolean.TryParse accepts True or False in any case; 1 and 0 fall back to Def.
        Dim xNode As XmlNode = ReadValue(CurrentXmlNode, XPath)
        If Not xNode Is Nothing Then
            Dim val As Boolean
            If Boolean.TryParse(xNode.InnerText, val) Then
                Return val
            End If
        End If
        Return Def
    End Function

    ''' <summary>
    ''' Function gets Boolean from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPaths"></param>
    ''' <param name="Def"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetBoolFromAny(ByRef CurrentXmlNode As XmlElement, ByVal XPaths() As String, Optional ByVal Def As Boolean = False) As Boolean
        ' A present element whose text does not parse is skipped, and the next path is tried.
        If Not XPaths Is Nothing Then
            For Each XPath As String In XPaths
                Dim xNode As XmlNode = ReadValue(CurrentXmlNode, XPath)
                If Not xNode Is Nothing Then
                    Dim val As Boolean
                    If Boolean.TryParse(xNode.InnerText, val) Then
                        Return val
                    End If
                End If
            Next
        End If
        Return Def
    End Function

    ''' <summary>
    ''' Function gets Byte from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPath"></param>
    ''' <param name="Def"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetByte(ByRef CurrentXmlNode As XmlElement, ByVal XPath As String, Optional ByVal Def As Byte = 0) As Byte
        ' Text outside 0 to 255, such as 300, fails to parse and returns Def.
        Dim xNode As XmlNode = ReadValue(CurrentXmlNode, XPath)
        If Not xNode Is Nothing Then
            Dim val As Byte
            If Byte.TryParse(xNode.InnerText, val) Then
                Return val
            End If
        End If
        Return Def
    End Function

    ''' <summary>
    ''' Function gets Double from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPath"></param>
    ''' <param name="Def"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDouble(ByRef CurrentXmlNode As XmlElement, ByVal XPath As String, Optional ByVal Def As Double = Double.NaN) As Double
        ' The default is NaN. Test the result with Double.IsNaN, because NaN never compares equal
        ' to itself.
        Dim xNode As XmlNode = ReadValue(CurrentXmlNode, XPath)
        If Not xNode Is Nothing Then
            Dim val As Double
            If Double.TryParse(xNode.InnerText, val) Then
                Return val
            End If
        End If
        Return Def
    End Function

    ''' <summary>
    ''' Function gets Double from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPaths"></param>
    ''' <param name="Def"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDoubleFromAny(ByRef CurrentXmlNode As XmlElement, ByVal XPaths() As String, Optional ByVal Def As Double = Double.NaN) As Double
        If Not XPaths Is Nothing Then
            For Each XPath As String In XPaths
                Dim xNode As XmlNode = ReadValue(CurrentXmlNode, XPath)
                If Not xNode Is Nothing Then
                    Dim val As Double
                    If Double.TryParse(xNode.InnerText, val) Then
                        Return val
                    End If
                End If
            Next
        End If
        Return Def
    End Function

    ''' <summary>
    ''' Function gets Enumeration from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetEnum(Of T As Structure)(ByRef CurrentXmlNode As XmlElement, ByVal XPath As String) As T
        ' Missing or unparsable text gives the zero value of T, with no caller default.
        ' Enum.TryParse also accepts numbers outside the defined members.
        Dim xNode As XmlNode = ReadValue(CurrentXmlNode, XPath)
        If Not xNode Is Nothing Then
            Dim val As T
            If [Enum].TryParse(xNode.InnerText, val) Then
                Return val
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Function gets Integer from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPath"></param>
    ''' <param name="Def"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetInt(ByRef CurrentXmlNode As XmlElement, ByVal XPath As String, Optional ByVal Def As Integer = 0) As Integer
        Dim xNode As XmlNode = ReadValue(CurrentXmlNode, XPath)
        If Not xNode Is Nothing Then
            Dim val As Integer
            If Integer.TryParse(xNode.InnerText, val) Then
                Return val
            End If
        End If
        Return Def
    End Function

    ''' <summary>
    ''' Function gets UInteger from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPath"></param>
    ''' <param name="Def"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetUInt(ByRef CurrentXmlNode As XmlElement, ByVal XPath As String, Optional ByVal Def As UInt64 = 0) As UInt32
        ' Parses as UInt32. Text such as 5000000000 does not fit the return type and returns Def.
        Dim xNode As XmlNode = ReadValue(CurrentXmlNode, XPath)
        If Not xNode Is Nothing Then
            Dim val As UInt32
            If UInt32.TryParse(xNode.InnerText, val) Then
                Return val
            End If
        End If
        Return Def
    End Function

    ''' <summary>
    ''' Function gets UShort from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPath"></param>
    ''' <param name="Def"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetUShort(ByRef CurrentXmlNode As XmlElement, ByVal XPath As String, Optional ByVal Def As UInt16 = 0) As UInt16
        ' Text above 65535, such as 70000, returns Def.
        Dim xNode As XmlNode = ReadValue(CurrentXmlNode, XPath)
        If Not xNode Is Nothing Then
            Dim val As UInt16
            If UInt16.TryParse(xNode.InnerText, val) Then
                Return val
            End If
        End If
        Return Def
    End Function

    ''' <summary>
    ''' Function adds DateTime to XmlNode (XmlPiece)
    ''' </summary>
    ''' <param name="X_XmlDoc"></param>
    ''' <param name="X_XmlElm"></param>
    ''' <param name="value"></param>
    ''' <param name="node_xpath"></param>
    ''' <remarks></remarks>
    Public Shared Sub AppendDateElement(ByRef X_XmlDoc As XmlDocument, ByRef X_XmlElm As XmlElement, ByVal value As DateTime, ByVal node_xpath As String)
        ' GetDateTime reads this back by splitting on commas and taking fields 1 to 6 after a
        ' three-character marker, so the prefix and separators must keep that layout. Fields are
        ' unpadded, and milliseconds and Kind are dropped.
        Dim xn As XmlElement = X_XmlDoc.CreateElement(node_xpath)
        Dim dateTimeSr As String = StringPool.StringTable.Text93()
        dateTimeSr = dateTimeSr + value.Year.ToString()
        dateTimeSr = dateTimeSr + StringPool.StringTable.Text10()
        dateTimeSr = dateTimeSr + value.Month.ToString
        dateTimeSr = dateTimeSr + StringPool.StringTable.Text10()
        dateTimeSr = dateTimeSr + value.Day.ToString()
        dateTimeSr = dateTimeSr + StringPool.StringTable.Text10()
        dateTimeSr = dateTimeSr + value.Hour.ToString()
        dateTimeSr = dateTimeSr + StringPool.StringTable.Text10()
        dateTimeSr = dateTimeSr + value.Minute.ToString()
        dateTimeSr = dateTimeSr + StringPool.StringTable.Text10()
        dateTimeSr = dateTimeSr + value.Second.ToString()
        xn.InnerText = dateTimeSr
        X_XmlElm.AppendChild(xn)
    End Sub

    ''' <summary>
    ''' Function gets DateTime from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPath"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDateTime(ByRef CurrentXmlNode As XmlElement, ByVal XPath As String, Optional ByVal defaultvalue As DateTime = Nothing) As DateTime
        ' The default Nothing is DateTime.MinValue.
        Dim xnode As XmlNode = ReadValue(CurrentXmlNode, XPath)
        If xnode Is Nothing Then
            Return defaultvalue
        End If
        Dim outdatetime As New DateTime
        ' Text shorter than three characters skips the marker check.
        If Not String.IsNullOrWhiteSpace(xnode.InnerText) AndAlso xnode.InnerText.Length >= 3 AndAlso xnode.InnerText.Substring(0, 3) = StringPool.StringTable.Text94() Then
            Try
                Dim fields() As String = xnode.InnerText.Split(","c)
                Dim YY As Integer
                ' An unreadable hour, minute or second becomes 0 and still gives a date. An
                ' unreadable year, month or day, or a missing field, makes the code throw, and the
                ' default is returned.
                Integer.TryParse(fields(1), YY)
                Dim MM As Integer
                Integer.TryParse(fields(2), MM)
                Dim DD As Integer
                Integer.TryParse(fields(3), DD)
                Dim HH As Integer
                Integer.TryParse(fields(4), HH)
                Dim mm___ As Integer
                Integer.TryParse(fields(5), mm___)
                Dim ss As Integer
                Integer.TryParse(fields(6), ss)
                outdatetime = New DateTime(YY, MM, DD, HH, mm___, ss)
                Return outdatetime
            Catch ex As Exception
                Return defaultvalue
            End Try
        End If
        ' Any text without the marker is parsed in the current culture.
        If DateTime.TryParse(xnode.InnerText, outdatetime) Then
            Return outdatetime
        End If
        Return defaultvalue
    End Function

    ''' <summary>
    ''' Function gets Date from (XmlElement CurrentXmlNode)
    ''' </summary>
    ''' <param name="CurrentXmlNode"></param>
    ''' <param name="XPaths"></param>
    ''' <param name="defaultvalue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDateTimeFromAny(ByRef CurrentXmlNode As XmlElement, ByVal XPaths() As String, Optional ByVal defaultvalue As DateTime = Nothing) As DateTime
        If Not XPaths Is Nothing Then
            For Each XPath As String In XPaths
                Dim xnode As XmlNode = ReadValue(CurrentXmlNode, XPath)
                If Not xnode Is Nothing Then
                    Dim outdatetime As New DateTime
                    ' Marker text that fails, or other unparsable text, moves on to the next path.
                    If Not String.IsNullOrWhiteSpace(xnode.InnerText) AndAlso xnode.InnerText.Length >= 3 AndAlso xnode.InnerText.Substring(0, 3) = StringPool.StringTable.Text94() Then
                        Try
                            Dim fields() As String = xnode.InnerText.Split(","c)
                            Dim YY As Integer
                            Integer.TryParse(fields(1), YY)
                            Dim MM As Integer
                            Integer.TryParse(fields(2), MM)
                            Dim DD As Integer
                            Integer.TryParse(fields(3), DD)
                            Dim HH As Integer
                            Integer.TryParse(fields(4), HH)
                            Dim mm___ As Integer
                            Integer.TryParse(fields(5), mm___)
                            Dim ss As Integer
                            Integer.TryParse(fields(6), ss)
                            outdatetime = New DateTime(YY, MM, DD, HH, mm___, ss)
                            Return outdatetime
                        Catch ex As Exception
                        End Try
                    End If
                    If DateTime.TryParse(xnode.InnerText, outdatetime) Then
                        Return outdatetime
                    End If
                End If
            Next
        End If
        Return defaultvalue
    End Function

End Class


End Namespace
