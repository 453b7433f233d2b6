Imports DirectShowLib
Imports VideoLibrary

Namespace P005
  ''' <summary>
  ''' The video manager's device scan over the boards registered in the DirectShow stand-in. The
  ''' cameras themselves need a WPF window, which doesn't run here.
  ''' </summary>
  <Collection("VideoModule")>
  Public Class VideoModuleTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "p005-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar

    Public Sub Dispose() Implements IDisposable.Dispose
      VideoModule.CloseAsync().Wait()
      StandInDevices.Clear()
      If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Scan_ListsTheBoardsAsSdAndHd()
      StandInDevices.AddSensoray2263()
      StandInDevices.AddSensoray2253()
      StandInDevices.AddSensoray2253(225302)
      Dim found = VideoModule.ListDevices()
      Assert.Equal({"SD", "SD", "HD"}, found.Select(Function(d) d.Prefix).ToArray())
      Assert.Equal({0, 1, 0}, found.Select(Function(d) d.Index).ToArray())
      Assert.Equal(3, found.Select(Function(d) d.Serial).Distinct().Count())
    End Sub

    <Fact>
    Public Sub Start_WithNoBoard_FindsNoCamera_AndRunsOn()
      VideoModule.StartAsync(folder).Wait()
      Assert.Empty(VideoModule.ListDevices())
      Assert.Empty(VideoModule.VM_Cameras)
      Assert.True(File.Exists(folder & "axcameras.xml"))
    End Sub

    ''' <summary>A board whose camera can't be opened is left out; the start goes on.</summary>
    <Fact>
    Public Sub Start_DropsACameraThatCannotOpen()
      StandInDevices.AddSensoray2253()
      VideoModule.StartAsync(folder).Wait()
      Assert.Empty(VideoModule.VM_Cameras)
      Dim doc As New XmlDocument()
      doc.Load(folder & "axcameras.xml")
      Assert.Empty(doc.SelectNodes("/Cameras/Camera"))
    End Sub

    ''' <summary>The poll lists the boards on each tick: one plugged in after the start is tried.</summary>
    <Fact>
    Public Sub Poll_TriesABoardPluggedInAfterTheStart()
      VideoModule.StartAsync(folder).Wait()
      Dim tried As New List(Of Camera)
      Dim added As Specialized.NotifyCollectionChangedEventHandler =
        Sub(sender, e) If e.NewItems IsNot Nothing Then tried.AddRange(e.NewItems.Cast(Of Camera)())
      AddHandler VideoModule.VM_Cameras.CollectionChanged, added
      Try
        StandInDevices.AddSensoray2253()
        Dim until = Date.Now.AddSeconds(5)
        While tried.Count = 0 AndAlso Date.Now < until
          Windows.Forms.Application.DoEvents()
          Threading.Thread.Sleep(50)
        End While
      Finally
        RemoveHandler VideoModule.VM_Cameras.CollectionChanged, added
      End Try
      Assert.Single(tried)
    End Sub
  End Class
End Namespace
