Imports VideoLibrary

Namespace P005
  ''' <summary>
  ''' The camera list file axcameras.xml and the video manager that keeps it. VideoModule is one
  ''' module for the whole program, so these run one after the other.
  ''' </summary>
  <Collection("VideoModule")>
  Public Class CameraListTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "p005-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar

    Public Sub Dispose() Implements IDisposable.Dispose
      VideoModule.CloseAsync().Wait()
      VideoModule.VM_Renderer = VideoRenderer.EVR
      VideoModule.VM_Decoder = VideoDecoder.Default
      If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub

    Private Function Load() As XmlDocument
      Dim doc As New XmlDocument()
      doc.Load(folder & "axcameras.xml")
      Return doc
    End Function

    <Fact>
    Public Sub Start_ReadsTheSystemEntry_AndSaveWritesIt()
      Directory.CreateDirectory(folder)
      File.WriteAllText(folder & "axcameras.xml",
        "<Cameras><System><VM_Renderer>VMR9</VM_Renderer><VM_Decoder>Intel_QuickSync</VM_Decoder></System></Cameras>")
      VideoModule.StartAsync(folder).Wait()
      Assert.Equal(VideoRenderer.VMR9, VideoModule.VM_Renderer)
      Assert.Equal(VideoDecoder.Intel_QuickSync, VideoModule.VM_Decoder)
      Assert.Empty(VideoModule.VM_Cameras)      ' no board registered

      Dim cam As New Camera()
      Assert.ThrowsAny(Of Exception)(Sub() cam.CreateDeviceAsync(IntPtr.Zero, 0, "HD", "usb#2263-1").Wait())
      VideoModule.VM_Decoder = VideoDecoder.No_Acceleration
      VideoModule.SaveCamera(cam)
      Dim doc = Load()
      Assert.Equal(1, doc.SelectNodes("/Cameras/System").Count)
      Assert.Equal("No_Acceleration", doc.SelectSingleNode("/Cameras/System/VM_Decoder").InnerText)
      Assert.Equal("HD1", doc.SelectSingleNode("/Cameras/Camera/DeviceName").InnerText)
    End Sub

    <Fact>
    Public Sub File_IsMadeWhenMissing_AndKeptWhenUnreadable()
      Dim list As New XmlFile_Cameras(folder)
      list.LoadXmlDocument()
      Assert.Equal("Cameras", Load().DocumentElement.Name)
      Assert.Null(list.GetSystemNode())

      File.WriteAllText(folder & "axcameras.xml", "<Cameras><Camera>")
      list.LoadXmlDocument()
      Assert.False(list.UpdateSystemNode())
      Assert.Equal("<Cameras><Camera>", File.ReadAllText(folder & "axcameras.xml"))
    End Sub

    <Fact>
    Public Sub File_OfARelativeFolder_IsLeftAlone()
      Dim list As New XmlFile_Cameras("relative" & Path.DirectorySeparatorChar)
      list.LoadXmlDocument()
      Assert.False(list.UpdateSystemNode())
      Assert.Null(list.GetCamNodes())
      Assert.False(Directory.Exists("relative"))
    End Sub

    ''' <summary>
    ''' A board whose device can't be made (here: a handle that is no WPF window) fails cleanly,
    ''' with its name and serial number kept, and its entry is stored, matched and forgotten by
    ''' serial number.
    ''' </summary>
    <Fact>
    Public Sub Camera_EntriesAreKeptBySerialNumber()
      Dim list As New XmlFile_Cameras(folder)
      list.LoadXmlDocument()
      Dim cam As New Camera()
      Dim failed = Assert.Throws(Of AggregateException)(Sub() cam.CreateDeviceAsync(IntPtr.Zero, 1, "SD", "usb#2253-7").Wait())
      Assert.IsType(Of InvalidOperationException)(failed.InnerException)
      Assert.Equal("SD2", cam.DeviceName)
      cam.UpdateVideoInfoAsync().Wait()         ' a closed camera does nothing any more

      Assert.True(list.AddCamera(cam, False))
      Assert.True(list.AddCamera(cam, True))
      Dim node = list.GetCamNode("usb#2253-7")
      Assert.Equal("SD2", node.SelectSingleNode("DeviceName").InnerText)
      Assert.Equal("30", node.SelectSingleNode("FileTime").InnerText)
      Assert.Equal(1, Load().SelectNodes("/Cameras/Camera").Count)

      Assert.True(list.DeleteCamera(cam))
      Assert.Null(list.GetCamNode("usb#2253-7"))
      Assert.Equal(0, Load().SelectNodes("/Cameras/Camera").Count)
    End Sub
  End Class
End Namespace
