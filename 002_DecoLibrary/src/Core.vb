''' <summary>
''' Constants shared by the conversion utilities: the depth of water that weighs one bar, in feet
''' of sea water and in metres of sea water.
''' </summary>
Friend Class Core
    Friend Const BarToFSWConverter As Double = 33
    Friend Const BarToMSWConverter As Double = 10
End Class
