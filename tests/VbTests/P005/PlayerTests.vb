Imports System.Reflection
Imports VideoLibrary

Namespace P005
  ''' <summary>The Player on RenvoLor.Playback over the DirectShow stand-in.</summary>
  <Collection("VideoModule")>
  Public Class PlayerTests
    Implements IDisposable

    Private ReadOnly file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ts")

    Public Sub New()
      ' The stand-in plays 1316 bytes each 40 ms: 50 of them last 2 s (20,000,000 x 100 ns).
      IO.File.WriteAllBytes(file, New Byte(1316 * 50 - 1) {})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      VideoModule.VM_Renderer = VideoRenderer.EVR
      VideoModule.VM_Decoder = VideoDecoder.Default
      IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Player_PlaysPausesSeeksAndCloses()
      Using p As New Player(file)
        Assert.False(p.Closed)
        Assert.Equal(20000000L, p.Length)
        p.Resume()
        Assert.False(p.Paused)
        p.Position = 10000000L
        Assert.InRange(p.Position, 10000000L, 20000000L)
        p.Pause()
        Assert.True(p.Paused)
        p.Dispose()
        Assert.True(p.Closed)
      End Using
    End Sub

    <Fact>
    Public Sub Player_OfAnotherKindOfFile_IsClosed()
      Using p As New Player(Path.ChangeExtension(file, ".avi"))
        Assert.True(p.Closed)
      End Using
    End Sub

    ''' <summary>The decoder and renderer chosen for the cameras are the ones the Player uses.</summary>
    <Fact>
    Public Sub Player_UsesTheChosenDecoderAndRenderer()
      VideoModule.VM_Decoder = VideoDecoder.DXVA2_Native
      VideoModule.VM_Renderer = VideoRenderer.EVR
      Using p As New Player(file)
        Dim playback = CType(GetType(Player).GetField("playback", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(p), RenvoLor.Playback)
        Dim decoder As RenvoLor.Playback.Decoder, renderer As RenvoLor.Playback.Renderer
        playback.GetDecoderType(decoder)
        playback.GetRendererType(renderer)
        Assert.Equal(RenvoLor.Playback.Decoder.DXVA2Native, decoder)
        Assert.Equal(RenvoLor.Playback.Renderer.Evr, renderer)
      End Using
    End Sub
  End Class
End Namespace
