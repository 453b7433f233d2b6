Imports HardwareLibrary

Namespace P004
  ''' <summary>
  ''' The serial device stand-in (stubs/SerialDevices) on a fresh pseudo-terminal, answering as the
  ''' devices given; PortName is the terminal that a SerialHub opens. Opening it as a serial port
  ''' under Mono needs the pty shim that tests/run.sh preloads.
  ''' </summary>
  Public Class SerialDevices
    Implements IDisposable
    Private ReadOnly standIn As Process
    Public ReadOnly Property PortName As String

    Public Sub New(ParamArray devices As String())
      Dim bin = Path.GetDirectoryName(GetType(SerialDevices).Assembly.Location)
      Dim config = Path.GetFileName(Path.GetFullPath(Path.Combine(bin, "..")))
      Dim exe = Path.GetFullPath(Path.Combine(bin, "..", "..", "..", "..", "..", "stubs", "SerialDevices", "bin", config, "net48", "SerialDevices.exe"))
      Dim args = String.Join(" ", devices.Select(Function(d) """" & d & """"))
      standIn = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {args}") With {
        .UseShellExecute = False, .RedirectStandardOutput = True})
      PortName = standIn.StandardOutput.ReadLine()
      Assert.StartsWith("/dev/", PortName)
    End Sub

    ''' <summary>A hub opened on the stand-in's terminal.</summary>
    Public Function OpenHub() As SerialHub
      Dim hub As New SerialHub
      hub.Open(PortName)
      Return hub
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      standIn.Kill()
      standIn.WaitForExit()
      standIn.Dispose()
    End Sub
  End Class
End Namespace
