Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.IO

''' <summary>
''' Helpers of the device classes and the camera-list file: path check, the encoder's overlay
''' bitmaps (whole BMP files: width at byte 18, height at byte 22) and the command line of the
''' ffmpeg process that records and streams.
''' </summary>
Friend NotInheritable Class Utilities

    ''' <summary>
    ''' Accepts only a rooted path that GetFullPath leaves unchanged. "C:\Data\" passes,
    ''' "C:\Data\..\X\" fails because it becomes "C:\X\", and "Data\" fails as it is relative.
    ''' </summary>
    Friend Shared Function IsValidPath(path As String) As Boolean
        If String.IsNullOrWhiteSpace(path) Then Return False
        If Not IO.Path.IsPathRooted(path) Then Return False
        Dim filename As String = IO.Path.GetFullPath(path)
        If filename <> path Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Size in pixels of the text in the font at size points (on a 96 dpi surface).
    ''' </summary>
    Friend Shared Function MeasureString(text As String, font As String, size As Single, bold As Boolean, italic As Boolean, underline As Boolean) As SizeF
        Dim style As FontStyle = If(bold, FontStyle.Bold, 0) Or If(italic, FontStyle.Italic, 0) Or If(underline, FontStyle.Underline, 0)
        Using f As New Font(font, size, style), bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
            Return g.MeasureString(text, f)
        End Using
    End Function

    ''' <summary>
    ''' The text drawn white on a transparent ground at size pixels, as a BMP file. style: 1 bold,
    ''' 2 italic, 4 underline, 8 black outline; alpha 0 (invisible) to 8 (opaque). The last
    ''' argument, False at every caller, changes nothing.
    ''' </summary>
    Friend Shared Function ProduceStringOverlay(text As String, font As String, size As Single, style As Integer, alpha As Integer, flag As Boolean) As Byte()
        Dim fs As FontStyle = CType(style And 7, FontStyle)
        Dim a As Integer = Math.Max(0, Math.Min(255, alpha * 255 \ 8))
        Using f As New Font(font, Math.Max(size, 1.0F), fs, GraphicsUnit.Pixel)
            Dim measured As SizeF
            Using probe As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(probe)
                measured = g.MeasureString(text, f)
            End Using
            Using bmp As New Bitmap(Math.Max(1, CInt(Math.Ceiling(measured.Width))), Math.Max(1, CInt(Math.Ceiling(measured.Height))), PixelFormat.Format32bppArgb),
                  g As Graphics = Graphics.FromImage(bmp),
                  path As New GraphicsPath(),
                  brush As New SolidBrush(Color.FromArgb(a, Color.White)),
                  pen As New Pen(Color.FromArgb(a, Color.Black), 2)
                g.Clear(Color.Transparent)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.TextRenderingHint = TextRenderingHint.AntiAlias
                path.AddString(text, f.FontFamily, CInt(f.Style), f.Size, New PointF(0, 0), StringFormat.GenericDefault)
                If (style And 8) <> 0 Then g.DrawPath(pen, path)
                g.FillPath(brush, path)
                Return ToBmp(bmp)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The image file scaled into maxwidth x maxheight (never enlarged), then by scale, as a BMP
    ''' file. A missing or unreadable file gives an empty array. The last argument, False at every
    ''' caller, changes nothing.
    ''' </summary>
    Friend Shared Function LoadAndScalePNG(path As String, maxwidth As Integer, maxheight As Integer, scale As Double, flag As Boolean) As Byte()
        If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then Return New Byte() {}
        Try
            Using src As Image = Image.FromFile(path)
                Dim fit As Double = Math.Min(1.0, Math.Min(maxwidth / src.Width, maxheight / src.Height)) * scale
                Using bmp As New Bitmap(Math.Max(1, CInt(src.Width * fit)), Math.Max(1, CInt(src.Height * fit)), PixelFormat.Format32bppArgb),
                      g As Graphics = Graphics.FromImage(bmp)
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g.DrawImage(src, 0, 0, bmp.Width, bmp.Height)
                    Return ToBmp(bmp)
                End Using
            End Using
        Catch ex As Exception
            Return New Byte() {}
        End Try
    End Function

    ''' <summary>
    ''' A 32-bit BMP file (rows bottom-up, pixels blue, green, red, alpha), so the transparency of
    ''' the ground and of the logo is kept.
    ''' </summary>
    Private Shared Function ToBmp(bmp As Bitmap) As Byte()
        Dim stride As Integer = bmp.Width * 4
        Dim pixels(stride * bmp.Height - 1) As Byte
        Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        For y As Integer = 0 To bmp.Height - 1
            Runtime.InteropServices.Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), pixels, (bmp.Height - 1 - y) * stride, stride)
        Next
        bmp.UnlockBits(data)
        Using ms As New MemoryStream(), w As New BinaryWriter(ms)
            w.Write(&H4D42US)                       ' "BM"
            w.Write(54 + pixels.Length)             ' file size
            w.Write(0)
            w.Write(54)                             ' offset of the pixels
            w.Write(40)                             ' BITMAPINFOHEADER
            w.Write(bmp.Width)
            w.Write(bmp.Height)
            w.Write(1S)                             ' planes
            w.Write(32S)                            ' bits per pixel
            w.Write(0)                              ' no compression
            w.Write(pixels.Length)
            w.Write(3780)                           ' 96 dpi in pixels per metre
            w.Write(3780)
            w.Write(0)
            w.Write(0)
            w.Write(pixels)
            w.Flush()
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' ffmpeg reads the MPEG-TS datagrams sent to 127.0.0.1:port and copies them, without
    ''' re-encoding, to each output: an output holding strftime codes (%Y…) is the record path,
    ''' cut into files of segmentseconds (one file when 0) as MP4 or MPEG-TS; any other is a stream
    ''' address (rtmp: FLV, rtsp: RTSP, else MPEG-TS). The last two numbers (callers pass 0 and
    ''' 8000) change nothing: nothing says what they stand for.
    ''' </summary>
    Friend Shared Function SerializeFFMPEGArguments(port As Integer, outputs As List(Of String), mp4 As Boolean, segmentseconds As Integer, value5 As Integer, value6 As Integer) As String
        Dim args As New System.Text.StringBuilder($"-hide_banner -loglevel error -f mpegts -i ""udp://127.0.0.1:{port}""")
        For Each output As String In outputs
            If String.IsNullOrWhiteSpace(output) Then Continue For
            args.Append(" -map 0 -c copy")
            If output.Contains("%Y") Then
                If mp4 Then args.Append(" -bsf:a aac_adtstoasc")
                args.Append($" -f segment -segment_format {If(mp4, "mp4", "mpegts")} -segment_time {If(segmentseconds > 0, segmentseconds, Integer.MaxValue)} -strftime 1 -reset_timestamps 1")
            ElseIf output.StartsWith("rtmp", StringComparison.OrdinalIgnoreCase) Then
                args.Append(" -f flv")
            ElseIf output.StartsWith("rtsp", StringComparison.OrdinalIgnoreCase) Then
                args.Append(" -f rtsp")
            Else
                args.Append(" -f mpegts")
            End If
            args.Append($" ""{output}""")
        Next
        Return args.ToString()
    End Function
End Class
