Imports System.Threading
Imports VideoLibrary

''' <summary>
''' Plays a recording (.mp4, .mov, .m4v, .ts, .mts or .m2ts) with the Player: its length, a second
''' of playing, a seek to the middle and a pause.
''' </summary>
Module Program
  Function Main(args As String()) As Integer
    If args.Length <> 1 Then
      Console.Error.WriteLine("Usage: VideoExample.exe <recording>")
      Return 2
    End If
    Using player As New Player(args(0))
      If player.Closed Then
        Console.WriteLine($"The player can't open {args(0)}.")
        Return 1
      End If
      Console.WriteLine($"Length:   {Seconds(player.Length)}")
      player.Resume()
      Thread.Sleep(1000)
      Console.WriteLine($"Playing:  {Seconds(player.Position)}")
      player.Position = player.Length \ 2
      player.Pause()
      Console.WriteLine($"Paused:   {Seconds(player.Position)} (after a seek to the middle)")
    End Using
    Return 0
  End Function

  ''' <summary>Player times are in units of 100 ns.</summary>
  Private Function Seconds(time As Long) As String
    Return (time / 10000000.0).ToString("F1") & " s"
  End Function
End Module
