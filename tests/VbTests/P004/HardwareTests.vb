Imports System.Collections.ObjectModel
Imports HardwareLibrary

Namespace P004
  ''' <summary>The snapshot of this machine; the jobs that change it act only on IDs that no device has.</summary>
  Public Class HardwareTests
    Private ReadOnly pc As New Hardware
    Private Const NoDevice As String = "VID_FFFF&PID_FFFF"

    Public Sub New()
      pc.Init()
    End Sub

    Private Shared Function Ids(ParamArray items As String()) As ReadOnlyCollection(Of String)
      Return New List(Of String)(items).AsReadOnly()
    End Function

    <Fact>
    Public Sub InitTakesTheSnapshotOfThisMachine()
      Assert.Equal(If(Directory.Exists("/sys/firmware/efi"), FirmwareType.Uefi, FirmwareType.Bios), pc.FirmwareType)
      Assert.Equal(Directory.Exists("/sys/firmware/efi/efivars") AndAlso
                   Directory.GetFiles("/sys/firmware/efi/efivars", "SecureBoot-*").Any(), pc.SecureBoot <> SecureBoot.Unavailable)
      Assert.Equal(File.Exists("/sys/module/module/parameters/sig_enforce"), pc.Certification <> Certification.NotAvailable)
      Dim uart = File.Exists("/sys/class/tty/ttyS0/type") AndAlso File.ReadAllText("/sys/class/tty/ttyS0/type").Trim() <> "0"
      Assert.Equal(uart, pc.SerialPorts.Any(Function(p) p.ComPort = "/dev/ttyS0"))
      Assert.All(pc.SerialPorts, Sub(p) Assert.False(String.IsNullOrEmpty(p.HardwareId)))
      Dim usb = If(Directory.Exists("/sys/bus/usb/devices"), Directory.GetDirectories("/sys/bus/usb/devices").Count(Function(d) File.Exists(d & "/idVendor")), 0)
      Assert.Equal(usb, pc.UsbDevices.Count)
      Assert.All(pc.UsbDevices, Sub(d) Assert.StartsWith("USB\VID_", d.HardwareId))
    End Sub

    <Fact>
    Public Sub PortsAndDevicesAreFoundByCaseSensitiveIdFragments()
      Assert.Equal(pc.SerialPorts, pc.ListSerialPorts(""))
      Assert.Equal(pc.UsbDevices, pc.ListUsbDevices(""))
      Assert.Empty(pc.ListSerialPorts(NoDevice))
      Assert.Empty(pc.ListUsbDevices(NoDevice))
      For Each port In pc.SerialPorts
        Assert.Contains(port, pc.ListSerialPorts(port.HardwareId))
        If port.HardwareId.ToLowerInvariant() <> port.HardwareId Then Assert.DoesNotContain(port, pc.ListSerialPorts(port.HardwareId.ToLowerInvariant()))
      Next
    End Sub

    <Fact>
    Public Sub DriversAreListedForDeviceIdsAndOnlyModulesAreUninstalled()
      Dim all = pc.SerialPorts.Select(Function(p) p.HardwareId).Concat(pc.UsbDevices.Select(Function(d) d.HardwareId)).ToArray()
      Dim drivers = pc.ListDrivers(Ids(all))
      For Each port In pc.SerialPorts
        Assert.Contains(port.HardwareId, drivers.Select(Function(d) d.HardwareId))
      Next
      Assert.All(drivers, Sub(d) Assert.True(Directory.Exists(d.DriverPath) AndAlso d.DriverName <> ""))
      Assert.Empty(pc.ListDrivers(Ids(NoDevice)))
      Assert.False(pc.UninstallDriver("/sys/module/p004_no_such_driver"))
      Assert.False(pc.UninstallDriver("C:\Windows\INF\oem4.inf"))
    End Sub

    <Fact>
    Public Sub ARebootIsSeenOnceAfterTheBootChanged()
      Dim stored = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "HardwareLibrary", "boot_id")
      Directory.CreateDirectory(Path.GetDirectoryName(stored))
      File.WriteAllText(stored, Guid.NewGuid().ToString())
      Assert.True(pc.HasRebooted())
      Assert.False(pc.HasRebooted())
    End Sub
  End Class
End Namespace
