' The code's own hidden strings. They are not decoded here: each member but Text160 returns its
' own name (Text161 returns "Text161") as a placeholder, so the jobs that rest on the real text
' (the Modbus element names, CSV headers and formats) run only as far as the README says.
Namespace StringPool
Friend NotInheritable Class StringTable
    Friend Shared Function Text10() As String
        Return "Text10"
    End Function
    Friend Shared Function Text11() As String
        Return "Text11"
    End Function
    Friend Shared Function Text19() As String
        Return "Text19"
    End Function
    Friend Shared Function Text29() As String
        Return "Text29"
    End Function
    Friend Shared Function Text32() As String
        Return "Text32"
    End Function
    Friend Shared Function Text34() As String
        Return "Text34"
    End Function
    Friend Shared Function Text62() As String
        Return "Text62"
    End Function
    Friend Shared Function Text74() As String
        Return "Text74"
    End Function
    Friend Shared Function Text82() As String
        Return "Text82"
    End Function
    Friend Shared Function Text112() As String
        Return "Text112"
    End Function
    Friend Shared Function Text113() As String
        Return "Text113"
    End Function
    Friend Shared Function Text117() As String
        Return "Text117"
    End Function
    ''' <summary>
    ''' Used only as a date format whose text must read back through CDate, which no name can be:
    ''' String.Empty is the general date format, which decodes nothing and puts no text in its place.
    ''' </summary>
    Friend Shared Function Text160() As String
        Return String.Empty
    End Function
    Friend Shared Function Text161() As String
        Return "Text161"
    End Function
    Friend Shared Function Text162() As String
        Return "Text162"
    End Function
    Friend Shared Function Text163() As String
        Return "Text163"
    End Function
    Friend Shared Function Text164() As String
        Return "Text164"
    End Function
    Friend Shared Function Text165() As String
        Return "Text165"
    End Function
    Friend Shared Function Text166() As String
        Return "Text166"
    End Function
    Friend Shared Function Text167() As String
        Return "Text167"
    End Function
    Friend Shared Function Text168() As String
        Return "Text168"
    End Function
    Friend Shared Function Text169() As String
        Return "Text169"
    End Function
    Friend Shared Function Text170() As String
        Return "Text170"
    End Function
    Friend Shared Function Text171() As String
        Return "Text171"
    End Function
    Friend Shared Function Text172() As String
        Return "Text172"
    End Function
    Friend Shared Function Text173() As String
        Return "Text173"
    End Function
    Friend Shared Function Text182() As String
        Return "Text182"
    End Function
    Friend Shared Function Text184() As String
        Return "Text184"
    End Function
    Friend Shared Function Text191() As String
        Return "Text191"
    End Function
    Friend Shared Function Text192() As String
        Return "Text192"
    End Function
    Friend Shared Function Text193() As String
        Return "Text193"
    End Function
    Friend Shared Function Text194() As String
        Return "Text194"
    End Function
    Friend Shared Function Text195() As String
        Return "Text195"
    End Function
    Friend Shared Function Text196() As String
        Return "Text196"
    End Function
    Friend Shared Function Text197() As String
        Return "Text197"
    End Function
    Friend Shared Function Text198() As String
        Return "Text198"
    End Function
End Class
End Namespace
