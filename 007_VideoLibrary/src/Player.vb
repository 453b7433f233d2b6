' Wraps a RenvoLor.Playback stream for one file so bindings can observe its length, position and
' volume. The constructor picks the decoder and renderer from VM_Decoder and VM_Renderer, starts
' the preview and hooks a timer. Resume enables that timer, which then announces Position changes
' about 30 times a second, and Pause stops it. Length and Position are read from the playback each
' time they are queried, and Dispose tears down the timer before stopping the stream.
Imports System.Drawing
Imports System.Timers

Public Class Player : Inherits ObservableObject
    Implements IDisposable

#Region "Members"

    ReadOnly playback As New RenvoLor.Playback
    ''' <summary>
    ''' 33 ms gives roughly 30 Position notifications per second, and only while Resume has the
    ''' timer enabled.
    ''' </summary>
    ReadOnly timer As New Timer With {.Interval = 33}

#End Region
#Region "States"

    Public Property Closed As Boolean = False
    Public Property Paused As Boolean = True

#End Region
#Region "Sets/Gets"

    Private _length As Long
    Public ReadOnly Property Length As Long
        Get
            ' Re-queries the playback on every read, passing the backing field to be filled.
            playback?.GetLength(_length)
            Return _length
        End Get
    End Property
    Private _position As Long
    Public Property Position As Long
        Get
            playback?.GetPosition(_position)
            Return _position
        End Get
        Set(value As Long)
            ' Seeks the stream directly and raises the notification itself, since the value is not
            ' stored here.
            playback?.SetPosition(value)
            NotifyPropertyChanged()
        End Set
    End Property
    Private _volume As Integer
    Public Property Volume As Integer
        Get
            Return _volume
        End Get
        Set(value As Integer)
            ' Clamps to the range -100 to 0, so 20 becomes 0 and -150 becomes -100; no change
            ' notification is raised.
            _volume = If(value < -100, -100, If(value > 0, 0, value))
            playback?.SetAudioVolume(_volume)
        End Set
    End Property

    Private _Path = Nothing
    Public ReadOnly Property Path
        Get
            Return _Path
        End Get
    End Property

#End Region
#Region "Constructor"

    Public Sub New(file As String)

        _Path = file

        ' The two libraries number their decoders and renderers differently: matched by name.
        Select Case VM_Decoder
            Case VideoDecoder.DXVA2_Native
                playback.SetDecoderType(RenvoLor.Playback.Decoder.DXVA2Native)
            Case VideoDecoder.DXVA2_Copyback
                playback.SetDecoderType(RenvoLor.Playback.Decoder.DXVA2Copyback)
            Case VideoDecoder.Intel_QuickSync
                playback.SetDecoderType(RenvoLor.Playback.Decoder.IntelQuickSync)
            Case VideoDecoder.Broadcom_CrystalHD
                playback.SetDecoderType(RenvoLor.Playback.Decoder.Broadcom)
            Case VideoDecoder.No_Acceleration
                playback.SetDecoderType(RenvoLor.Playback.Decoder.NoAcceleration)
            ' Any decoder without a match here falls back to the Microsoft decoder, and any
            ' renderer without a match below falls back to EVR.
            Case Else
                playback.SetDecoderType(RenvoLor.Playback.Decoder.Microsoft)
        End Select
        Select Case VM_Renderer
            Case VideoRenderer.VMR9
                playback.SetRendererType(RenvoLor.Playback.Renderer.Vmr9)
            Case VideoRenderer.VMR7
                playback.SetRendererType(RenvoLor.Playback.Renderer.Vmr7)
            Case Else
                playback.SetRendererType(RenvoLor.Playback.Renderer.Evr)
        End Select

        If playback.StartPreview(file) Then Dispose()

        AddHandler timer.Elapsed, AddressOf TimerElapsed
        ' Announces Length so bindings read it once the preview has been started.
        NotifyPropertyChanged(NameOf(Length))
    End Sub

#End Region
#Region "Destructor"

    Private disposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The disposing flag is not consulted; disposedValue alone makes repeated calls do
        ' nothing.
        If Not disposedValue Then

            ' Timer teardown comes before StopStream, so no further Position notifications fire
            ' during or after the stop.
            RemoveHandler timer.Elapsed, AddressOf TimerElapsed
            timer.Dispose()

            playback.StopStream()
            Closed = True

            disposedValue = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
#Region "Functions"

    Public Sub Pause()
        timer.Enabled = False
        ' The timer stops regardless, but Paused only changes when the playback call returns a
        ' non-negative result.
        If playback?.Pause() >= 0 Then _Paused = True
    End Sub
    Public Sub [Resume]()
        timer.Enabled = True
        If playback?.Resume() >= 0 Then _Paused = False
    End Sub

    Public Sub RedrawPreview(handle As IntPtr, rect As Rectangle)
        ' redraw material
        playback.RepaintPreview(handle)
        ' Repaints into the given window, then resizes the preview to the rectangle converted to a
        ' DsRect.
        playback.ResizePreview(CType(rect, DirectShowLib.DsRect))
    End Sub

#End Region
#Region "Timer Events"
    ''' <summary>
    ''' System.Timers raises this on a thread-pool thread, so listeners receive the notification off
    ''' the UI thread and read Position from there.
    ''' </summary>
    Public Sub TimerElapsed(sender As Object, e As ElapsedEventArgs)
        NotifyPropertyChanged(NameOf(Position))
    End Sub
#End Region

End Class
