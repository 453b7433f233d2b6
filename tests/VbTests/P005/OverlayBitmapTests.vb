Imports System.Drawing
Imports System.Drawing.Imaging
Imports VideoLibrary

Namespace P005
  ''' <summary>The bitmaps handed to the encoder's overlays: whole BMP files.</summary>
  Public Class OverlayBitmapTests

    Private Shared Function BmpSize(bmp As Byte()) As Size
      Assert.Equal(AscW("B"c), CInt(bmp(0)))
      Assert.Equal(AscW("M"c), CInt(bmp(1)))
      Return New Size(BitConverter.ToInt32(bmp, 18), BitConverter.ToInt32(bmp, 22))
    End Function

    <Fact>
    Public Sub Text_IsDrawnAtItsMeasuredSize()
      Dim small = BmpSize(Utilities.ProduceStringOverlay("12.5 m", "Tahoma", 20, 0, 8, False))
      Dim large = BmpSize(Utilities.ProduceStringOverlay("12.5 m", "Tahoma", 40, 1 Or 8, 8, False))
      Assert.True(small.Width > 0 AndAlso small.Height > 0)
      Assert.True(large.Width > small.Width AndAlso large.Height > small.Height)
      ' Measured at 0.75 x the size in points, as the device classes place it: the bitmap's size.
      Dim measured = Utilities.MeasureString("12.5 m", "Tahoma", 0.75F * 20, False, False, False)
      Assert.InRange(measured.Width, small.Width - 2, small.Width + 2)
    End Sub

    <Fact>
    Public Sub Text_OfAlphaZero_IsInvisible()
      Dim seen = Utilities.ProduceStringOverlay("CLEAR", "Tahoma", 30, 0, 8, False)
      Dim clear = Utilities.ProduceStringOverlay("CLEAR", "Tahoma", 30, 0, 0, False)
      Dim offset = BitConverter.ToInt32(clear, 10)
      Assert.Contains(seen.Skip(offset).Where(Function(b, i) i Mod 4 = 3), Function(a) a = 255)
      Assert.All(clear.Skip(offset).Where(Function(b, i) i Mod 4 = 3), Sub(a) Assert.Equal(0, CInt(a)))
    End Sub

    <Fact>
    Public Sub Logo_IsScaledIntoItsBox_NeverEnlarged()
      Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
      Try
        Using logo As New Bitmap(400, 200)
          logo.Save(file, ImageFormat.Png)
        End Using
        ' A quarter of 704x576 is 176x144; 400x200 fits at 0.44, then scale 0.55.
        Assert.Equal(New Size(97, 48), BmpSize(Utilities.LoadAndScalePNG(file, 176, 144, 0.55, False)))
        Assert.Equal(New Size(400, 200), BmpSize(Utilities.LoadAndScalePNG(file, 1920, 1080, 1.0, False)))
      Finally
        IO.File.Delete(file)
      End Try
    End Sub

    <Fact>
    Public Sub Logo_ThatIsMissingOrNoImage_GivesNone()
      Assert.True(Utilities.LoadAndScalePNG(Path.Combine(Path.GetTempPath(), "no-such-logo.png"), 176, 144, 1, False).Length < 2)
      Dim file = Path.GetTempFileName()
      Try
        IO.File.WriteAllText(file, "not an image")
        Assert.True(Utilities.LoadAndScalePNG(file, 176, 144, 1, False).Length < 2)
      Finally
        IO.File.Delete(file)
      End Try
    End Sub
  End Class
End Namespace
