''' <summary>
''' Stands in for the string table that the code hides its own strings in. Each member returns
''' its own name ("GetString64") as a placeholder: nothing is decoded or replaced by plain text.
''' Only the members that the built files call are here.
''' </summary>
Namespace Global.App.Resources
    Public Class StringResources
        Public Shared Function GetString0() As String
            Return "GetString0"
        End Function
        Public Shared Function GetString1() As String
            Return "GetString1"
        End Function
        Public Shared Function GetString2() As String
            Return "GetString2"
        End Function
        Public Shared Function GetString3() As String
            Return "GetString3"
        End Function
        Public Shared Function GetString4() As String
            Return "GetString4"
        End Function
        Public Shared Function GetString5() As String
            Return "GetString5"
        End Function
        Public Shared Function GetString6() As String
            Return "GetString6"
        End Function
        Public Shared Function GetString7() As String
            Return "GetString7"
        End Function
        Public Shared Function GetString8() As String
            Return "GetString8"
        End Function
        Public Shared Function GetString9() As String
            Return "GetString9"
        End Function
        Public Shared Function GetString11() As String
            Return "GetString11"
        End Function
        Public Shared Function GetString12() As String
            Return "GetString12"
        End Function
        Public Shared Function GetString13() As String
            Return "GetString13"
        End Function
        Public Shared Function GetString14() As String
            Return "GetString14"
        End Function
        Public Shared Function GetString27() As String
            Return "GetString27"
        End Function
        Public Shared Function GetString29() As String
            Return "GetString29"
        End Function
        Public Shared Function GetString31() As String
            Return "GetString31"
        End Function
        Public Shared Function GetString32() As String
            Return "GetString32"
        End Function
        Public Shared Function GetString33() As String
            Return "GetString33"
        End Function
        Public Shared Function GetString34() As String
            Return "GetString34"
        End Function
        Public Shared Function GetString35() As String
            Return "GetString35"
        End Function
        Public Shared Function GetString36() As String
            Return "GetString36"
        End Function
        Public Shared Function GetString37() As String
            Return "GetString37"
        End Function
        Public Shared Function GetString38() As String
            Return "GetString38"
        End Function
        Public Shared Function GetString39() As String
            Return "GetString39"
        End Function
        Public Shared Function GetString40() As String
            Return "GetString40"
        End Function
        Public Shared Function GetString41() As String
            Return "GetString41"
        End Function
        Public Shared Function GetString42() As String
            Return "GetString42"
        End Function
        Public Shared Function GetString43() As String
            Return "GetString43"
        End Function
        Public Shared Function GetString44() As String
            Return "GetString44"
        End Function
        Public Shared Function GetString45() As String
            Return "GetString45"
        End Function
        Public Shared Function GetString46() As String
            Return "GetString46"
        End Function
        Public Shared Function GetString47() As String
            Return "GetString47"
        End Function
        Public Shared Function GetString48() As String
            Return "GetString48"
        End Function
        Public Shared Function GetString49() As String
            Return "GetString49"
        End Function
        Public Shared Function GetString50() As String
            Return "GetString50"
        End Function
        Public Shared Function GetString51() As String
            Return "GetString51"
        End Function
        Public Shared Function GetString52() As String
            Return "GetString52"
        End Function
        Public Shared Function GetString53() As String
            Return "GetString53"
        End Function
        Public Shared Function GetString54() As String
            Return "GetString54"
        End Function
        Public Shared Function GetString55() As String
            Return "GetString55"
        End Function
        Public Shared Function GetString56() As String
            Return "GetString56"
        End Function
        Public Shared Function GetString57() As String
            Return "GetString57"
        End Function
        Public Shared Function GetString58() As String
            Return "GetString58"
        End Function
        Public Shared Function GetString59() As String
            Return "GetString59"
        End Function
        Public Shared Function GetString60() As String
            Return "GetString60"
        End Function
        Public Shared Function GetString61() As String
            Return "GetString61"
        End Function
        Public Shared Function GetString62() As String
            Return "GetString62"
        End Function
        Public Shared Function GetString63() As String
            Return "GetString63"
        End Function
        Public Shared Function GetString64() As String
            Return "GetString64"
        End Function
        Public Shared Function GetString70() As String
            Return "GetString70"
        End Function
        Public Shared Function GetString71() As String
            Return "GetString71"
        End Function
        Public Shared Function GetString83() As String
            Return "GetString83"
        End Function
        Public Shared Function GetString108() As String
            Return "GetString108"
        End Function
        Public Shared Function GetString118() As String
            Return "GetString118"
        End Function
        Public Shared Function GetString129() As String
            Return "GetString129"
        End Function
        Public Shared Function GetString239() As String
            Return "GetString239"
        End Function
        Public Shared Function GetString240() As String
            Return "GetString240"
        End Function
        Public Shared Function GetString241() As String
            Return "GetString241"
        End Function
        Public Shared Function GetString242() As String
            Return "GetString242"
        End Function
        Public Shared Function GetString243() As String
            Return "GetString243"
        End Function
        Public Shared Function GetString244() As String
            Return "GetString244"
        End Function
        Public Shared Function GetString245() As String
            Return "GetString245"
        End Function
        Public Shared Function GetString246() As String
            Return "GetString246"
        End Function
        Public Shared Function GetString247() As String
            Return "GetString247"
        End Function
        Public Shared Function GetString248() As String
            Return "GetString248"
        End Function
        Public Shared Function GetString249() As String
            Return "GetString249"
        End Function
        Public Shared Function GetString250() As String
            Return "GetString250"
        End Function
        Public Shared Function GetString251() As String
            Return "GetString251"
        End Function
        Public Shared Function GetString252() As String
            Return "GetString252"
        End Function
        Public Shared Function GetString253() As String
            Return "GetString253"
        End Function
        Public Shared Function GetString254() As String
            Return "GetString254"
        End Function
        Public Shared Function GetString255() As String
            Return "GetString255"
        End Function
        Public Shared Function GetString256() As String
            Return "GetString256"
        End Function
        Public Shared Function GetString257() As String
            Return "GetString257"
        End Function
        Public Shared Function GetString258() As String
            Return "GetString258"
        End Function
        Public Shared Function GetString259() As String
            Return "GetString259"
        End Function
        Public Shared Function GetString260() As String
            Return "GetString260"
        End Function
        Public Shared Function GetString261() As String
            Return "GetString261"
        End Function
        Public Shared Function GetString262() As String
            Return "GetString262"
        End Function
        Public Shared Function GetString263() As String
            Return "GetString263"
        End Function
        Public Shared Function GetString264() As String
            Return "GetString264"
        End Function
        Public Shared Function GetString265() As String
            Return "GetString265"
        End Function
        Public Shared Function GetString266() As String
            Return "GetString266"
        End Function
        Public Shared Function GetString267() As String
            Return "GetString267"
        End Function
        Public Shared Function GetString268() As String
            Return "GetString268"
        End Function
        Public Shared Function GetString269() As String
            Return "GetString269"
        End Function
        Public Shared Function GetString270() As String
            Return "GetString270"
        End Function
        Public Shared Function GetString271() As String
            Return "GetString271"
        End Function
        Public Shared Function GetString272() As String
            Return "GetString272"
        End Function
        Public Shared Function GetString273() As String
            Return "GetString273"
        End Function
        Public Shared Function GetString274() As String
            Return "GetString274"
        End Function
        Public Shared Function GetString275() As String
            Return "GetString275"
        End Function
        Public Shared Function GetString276() As String
            Return "GetString276"
        End Function
        Public Shared Function GetString277() As String
            Return "GetString277"
        End Function
        Public Shared Function GetString283() As String
            Return "GetString283"
        End Function
        Public Shared Function GetString287() As String
            Return "GetString287"
        End Function
        Public Shared Function GetString288() As String
            Return "GetString288"
        End Function
        Public Shared Function GetString294() As String
            Return "GetString294"
        End Function
        Public Shared Function GetString295() As String
            Return "GetString295"
        End Function
        Public Shared Function GetString296() As String
            Return "GetString296"
        End Function
        Public Shared Function GetString297() As String
            Return "GetString297"
        End Function
        Public Shared Function GetString316() As String
            Return "GetString316"
        End Function
        Public Shared Function GetString319() As String
            Return "GetString319"
        End Function
        Public Shared Function GetString320() As String
            Return "GetString320"
        End Function
        Public Shared Function GetString321() As String
            Return "GetString321"
        End Function
        Public Shared Function GetString322() As String
            Return "GetString322"
        End Function
        Public Shared Function GetString323() As String
            Return "GetString323"
        End Function
        Public Shared Function GetString324() As String
            Return "GetString324"
        End Function
        Public Shared Function GetString325() As String
            Return "GetString325"
        End Function
        Public Shared Function GetString326() As String
            Return "GetString326"
        End Function
        Public Shared Function GetString335() As String
            Return "GetString335"
        End Function
        Public Shared Function GetString336() As String
            Return "GetString336"
        End Function
        Public Shared Function GetString337() As String
            Return "GetString337"
        End Function
        Public Shared Function GetString338() As String
            Return "GetString338"
        End Function
        Public Shared Function GetString340() As String
            Return "GetString340"
        End Function
    End Class
End Namespace
