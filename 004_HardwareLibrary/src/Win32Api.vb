Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The OS layer that Hardware calls late-bound, with only the members it calls. On Linux it reads
''' the kernel's own view of the machine: /sys for firmware, module signing, serial ports, USB
''' devices and their drivers, efivars for Secure Boot and /proc for the boot.
''' </summary>
Public Class Win32Api
    Private Const SysUsbDevices As String = "/sys/bus/usb/devices"
    Private Const SecureBootVariable As String = "/sys/firmware/efi/efivars/SecureBoot-8be4df61-93ca-11d2-aa0d-00e098032b8c"
    Private Const O_NONBLOCK As Integer = &H800

    <DllImport("libc", EntryPoint:="realpath", SetLastError:=True)>
    Private Shared Function ResolvePath(path As String, resolved As StringBuilder) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Shared Function delete_module(name As String, flags As Integer) As Integer
    End Function

    ''' <summary>
    ''' Module signing: enforced (Required), checked but not enforced (NotRequired), or a kernel
    ''' without signature checking (NotAvailable).
    ''' </summary>
    Public Function GetCertification() As Certification
        Dim enforce = ReadText("/sys/module/module/parameters/sig_enforce")
        If enforce Is Nothing Then Return Certification.NotAvailable
        Return If(enforce = "Y", Certification.Required, Certification.NotRequired)
    End Function

    Public Function GetFirmwareType() As FirmwareType
        If Directory.Exists("/sys/firmware/efi") Then Return FirmwareType.Uefi
        If Directory.Exists("/sys/firmware") Then Return FirmwareType.Bios
        Return FirmwareType.Unknown
    End Function

    ''' <summary>
    ''' The EFI variable holds four attribute bytes, then the value: 1 when Secure Boot is on.
    ''' </summary>
    Public Function GetSecureBoot() As SecureBoot
        If Not File.Exists(SecureBootVariable) Then Return SecureBoot.Unavailable
        Dim variable = File.ReadAllBytes(SecureBootVariable)
        Return If(variable.Length > 4 AndAlso variable(4) = 1, SecureBoot.Enabled, SecureBoot.Disabled)
    End Function

    Public Function ListSerialPorts() As List(Of SerialPort)
        Dim ports As New List(Of SerialPort)
        For Each tty In SerialTtys()
            ports.Add(New SerialPort With {.HardwareId = PortNode(tty)(0), .ComPort = "/dev/" & Path.GetFileName(tty)})
        Next
        Return ports
    End Function

    ''' <summary>
    ''' A USB device's driver is the one bound to its first interface; the device itself is held
    ''' by the generic usb driver.
    ''' </summary>
    Public Function ListUsbDevices() As List(Of UsbDevice)
        Dim devices As New List(Of UsbDevice)
        For Each dev In UsbDeviceDirs()
            Dim node = FirstInterface(dev)
            Dim modulePath = DriverPath(node)
            devices.Add(New UsbDevice With {
                .HardwareId = UsbHardwareId(dev),
                .DriverDesc = ReadText(Path.Combine(dev, "product")),
                .DriverName = DriverName(node),
                .DriverInf = modulePath,
                .DriverVersion = If(modulePath Is Nothing, Nothing, ReadText(Path.Combine(modulePath, "version")))
            })
        Next
        Return devices
    End Function

    ''' <summary>
    ''' De-authorizing a USB device disconnects it from its drivers and powers its interfaces down;
    ''' authorizing it again makes the kernel enumerate it afresh. Needs root.
    ''' </summary>
    Public Sub DoPowerCycleUsbDevices(DeviceId As String)
        For Each dev In UsbDeviceDirs()
            If UsbHardwareId(dev).Contains(DeviceId) Then
                File.WriteAllText(Path.Combine(dev, "authorized"), "0")
                File.WriteAllText(Path.Combine(dev, "authorized"), "1")
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when the kernel's boot ID differs from the one stored at the previous call, in the
    ''' user's local application data; the first call on a machine stores it and returns False.
    ''' </summary>
    Public Function HasRebooted() As Boolean
        Dim bootId = ReadText("/proc/sys/kernel/random/boot_id")
        Dim stored = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "HardwareLibrary", "boot_id")
        Dim previous = ReadText(stored)
        Directory.CreateDirectory(Path.GetDirectoryName(stored))
        File.WriteAllText(stored, bootId)
        Return previous IsNot Nothing AndAlso previous <> bootId
    End Function

    ''' <summary>
    ''' The drivers of the USB devices and serial ports whose hardware ID contains one of the IDs.
    ''' DriverPath is the kernel module's folder (/sys/module/name), or the driver's own folder for a
    ''' driver built into the kernel; the version, where the module states one, is packed into
    ''' DriverVerVal as four 16-bit fields.
    ''' </summary>
    Public Function ListDrivers(DeviceIds As ReadOnlyCollection(Of String)) As List(Of Driver)
        Dim drivers As New List(Of Driver)
        Dim nodes = UsbDeviceDirs().Select(Function(dev) New String() {UsbHardwareId(dev), FirstInterface(dev), dev}).Concat(SerialTtys().Select(AddressOf PortNode))
        For Each node In nodes
            Dim name = DriverName(node(1))
            If name Is Nothing OrElse Not DeviceIds.Any(Function(id) node(0).Contains(id)) Then Continue For
            Dim driverFolder = DriverPath(node(1))
            Dim version = ReadText(Path.Combine(driverFolder, "version"))
            Dim versionValue As ULong = 0
            If version IsNot Nothing Then
                For Each part In Regex.Matches(version, "\d+").Cast(Of Match).Take(4).Select(Function(m) CULng(m.Value) And &HFFFFUL).Select(Function(v, i) v << (48 - 16 * i))
                    versionValue = versionValue Or part
                Next
            End If
            drivers.Add(New Driver With {
                .HardwareId = node(0),
                .DriverName = name,
                .DriverPath = driverFolder,
                .DriverMfg = ReadText(Path.Combine(node(2), "manufacturer")),
                .DriverDesc = ReadText(Path.Combine(node(2), "product")),
                .DriverVerStr = version,
                .DriverVerVal = versionValue
            })
        Next
        Return drivers
    End Function

    ''' <summary>
    ''' Unloads the kernel module whose folder ListDrivers gave as DriverPath, which detaches it from
    ''' every device it drives. False for any other path, for a driver built into the kernel and for a
    ''' module in use. Needs root.
    ''' </summary>
    Public Function UninstallDriver(InfPath As String) As Boolean
        Dim folder = InfPath.TrimEnd("/"c)
        If Path.GetDirectoryName(folder) <> "/sys/module" Then Return False
        Return delete_module(Path.GetFileName(folder), O_NONBLOCK) = 0
    End Function

    ''' <summary>
    ''' The tty entries of serial ports: 8250 UARTs that hold a port (type other than 0), USB serial
    ''' adapters and USB modems.
    ''' </summary>
    Private Function SerialTtys() As IEnumerable(Of String)
        Return Directory.GetDirectories("/sys/class/tty").
            Where(Function(tty) Regex.IsMatch(Path.GetFileName(tty), "^tty(S|USB|ACM)\d+$") AndAlso
                                Directory.Exists(Path.Combine(tty, "device")) AndAlso
                                ReadText(Path.Combine(tty, "type")) <> "0").
            OrderBy(Function(tty) tty)
    End Function

    ''' <summary>
    ''' A port's hardware ID, the device node that holds its driver and the node that describes it.
    ''' An FTDI port is named as FTDI's own bus names it: VID+PID+serial number and the port letter
    ''' (A for the chip's first interface).
    ''' </summary>
    Private Function PortNode(tty As String) As String()
        Dim dev = RealPath(Path.Combine(tty, "device"))
        Dim usb = Ancestor(dev, "idVendor")
        If usb IsNot Nothing Then
            If DriverName(dev) <> "ftdi_sio" Then Return {UsbHardwareId(usb), dev, usb}
            Dim letter = ChrW(AscW("A"c) + CInt("&H" & ReadText(Path.Combine(Ancestor(dev, "bInterfaceNumber"), "bInterfaceNumber"))))
            Return {"FTDIBUS\VID_" & UsbId(usb, "idVendor") & "+PID_" & UsbId(usb, "idProduct") & "+" & ReadText(Path.Combine(usb, "serial")) & letter & "\0000", dev, usb}
        End If
        Dim pnp = Ancestor(dev, "id")
        If pnp IsNot Nothing Then Return {"ACPI\" & ReadText(Path.Combine(pnp, "id")).Split(ControlChars.Lf)(0), pnp, pnp}
        Return {If(ReadText(Path.Combine(dev, "modalias")), dev).Replace(":"c, "\"c).ToUpperInvariant(), dev, dev}
    End Function

    Private Function UsbDeviceDirs() As IEnumerable(Of String)
        If Not Directory.Exists(SysUsbDevices) Then Return New String() {}
        Return Directory.GetDirectories(SysUsbDevices).Select(AddressOf RealPath).
            Where(Function(dev) File.Exists(Path.Combine(dev, "idVendor")))
    End Function

    ''' <summary>
    ''' USB\VID_vvvv&amp;PID_pppp\ and the serial number, or the device's place on the bus when it
    ''' has none.
    ''' </summary>
    Private Function UsbHardwareId(dev As String) As String
        Return "USB\VID_" & UsbId(dev, "idVendor") & "&PID_" & UsbId(dev, "idProduct") & "\" & If(ReadText(Path.Combine(dev, "serial")), Path.GetFileName(dev))
    End Function

    Private Function UsbId(dev As String, name As String) As String
        Return ReadText(Path.Combine(dev, name)).ToUpperInvariant()
    End Function

    Private Function FirstInterface(dev As String) As String
        Return Directory.GetDirectories(dev).Where(Function(d) File.Exists(Path.Combine(d, "bInterfaceNumber"))).OrderBy(Function(d) d).FirstOrDefault()
    End Function

    Private Function DriverName(node As String) As String
        If node Is Nothing Then Return Nothing
        Dim driver = RealPath(Path.Combine(node, "driver"))
        Return If(driver Is Nothing, Nothing, Path.GetFileName(driver))
    End Function

    Private Function DriverPath(node As String) As String
        If node Is Nothing Then Return Nothing
        Dim driver = RealPath(Path.Combine(node, "driver"))
        If driver Is Nothing Then Return Nothing
        Dim moduleFolder = RealPath(Path.Combine(driver, "module"))
        If moduleFolder Is Nothing AndAlso Directory.Exists("/sys/module/" & Path.GetFileName(driver)) Then moduleFolder = "/sys/module/" & Path.GetFileName(driver)
        Return If(moduleFolder, driver)
    End Function

    Private Function Ancestor(dir As String, fileName As String) As String
        While dir IsNot Nothing AndAlso dir.StartsWith("/sys/devices/")
            If File.Exists(Path.Combine(dir, fileName)) Then Return dir
            dir = Path.GetDirectoryName(dir)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' The target of a sysfs link with every link on the way resolved; Nothing if it does not exist.
    ''' </summary>
    Private Function RealPath(link As String) As String
        Dim resolved As New StringBuilder(4096)
        Return If(ResolvePath(link, resolved) = IntPtr.Zero, Nothing, resolved.ToString())
    End Function

    ''' <summary>
    ''' A sysfs or proc file's text without the line end; Nothing if it is absent or unreadable.
    ''' </summary>
    Private Function ReadText(fileName As String) As String
        Try
            Return If(File.Exists(fileName), File.ReadAllText(fileName).TrimEnd(), Nothing)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return Nothing
        End Try
    End Function
End Class
