' Caches hardware facts and device lists from a late-bound OS backend created in Init, then
' answers filtered queries from those cached lists. Init must run first: before it, OsHardware is
' Nothing and the device lists are empty. Driver listing, USB power cycling, reboot detection and
' uninstall pass straight through to the backend.
Option Explicit On
Option Strict Off
Option Infer On
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Public Class Hardware
    Public ReadOnly Property OsHardware As Object
    Public ReadOnly Property Certification As Certification
    Public ReadOnly Property FirmwareType As FirmwareType
    Public ReadOnly Property SecureBoot As SecureBoot
    Public ReadOnly Property SerialPorts As ReadOnlyCollection(Of SerialPort)
        Get
            Return _SerialPorts.AsReadOnly
        End Get
    End Property
    Private Property _SerialPorts As New List(Of SerialPort)
    Public ReadOnly Property UsbDevices As ReadOnlyCollection(Of UsbDevice)
        Get
            Return _UsbDevices.AsReadOnly
        End Get
    End Property
    Private Property _UsbDevices As New List(Of UsbDevice)

    Public Sub Init()
        _OsHardware = New Win32Api
        _Certification = CType(OsHardware.GetCertification, Certification)
        _FirmwareType = CType(OsHardware.GetFirmwareType, FirmwareType)
        _SecureBoot = CType(OsHardware.GetSecureBoot, SecureBoot)

        ' These replace the lists wholesale, so SerialPorts and UsbDevices reflect only the most
        ' recent Init call.
        _SerialPorts = OsHardware.ListSerialPorts
        _UsbDevices = OsHardware.ListUsbDevices
    End Sub

    Public Sub DoPowerCycleUsbDevices(ByVal DeviceIds As ReadOnlyCollection(Of String))
        ' Devices are power-cycled one at a time in the given order; an exception from one stops
        ' the remaining ones.
        For Each DeviceId As String In DeviceIds
            OsHardware.DoPowerCycleUsbDevices(DeviceId)
        Next
    End Sub

    Public Function HasRebooted() As Boolean
        Return OsHardware.HasRebooted
    End Function
    Public Function ListDrivers(ByVal DeviceIds As ReadOnlyCollection(Of String)) As ReadOnlyCollection(Of Driver)
        Dim ret = New List(Of Driver)
        ' Backend results are copied into a new list so the returned read-only view is not tied to
        ' the backend's collection.
        For Each item In OsHardware.ListDrivers(DeviceIds)
            ret.Add(item)
        Next

        Return ret.AsReadOnly
    End Function
    Public Function ListSerialHubs() As ReadOnlyCollection(Of SerialHub)
        Dim hubs As New List(Of SerialHub)

        For Each item In SerialPorts
            If item.HardwareId.Contains("VID_0403+PID_6001") Then
                Dim hub As New SerialHub
                Try
                    hub.Open(item.ComPort)
                    ' Wait blocks until the sensor listing finishes. A hub that fails to open or
                    ' list sensors is disposed and skipped, while returned hubs are left
                    ' undisposed.
                    hub.ListSensors().Wait()
                    hubs.Add(hub)
                Catch ex As Exception
                    hub.Dispose()
                End Try

            End If
        Next

        Return hubs.AsReadOnly
    End Function
    Public Function ListSerialPorts(ByVal HardwareId As String) As ReadOnlyCollection(Of SerialPort)
        Dim ports As New List(Of SerialPort)
        For Each SerialPort As SerialPort In SerialPorts
            ' String.Contains is an ordinal, case-sensitive substring test, so "VID_0403" matches
            ' "USB\VID_0403+PID_6001", and an empty HardwareId matches every port.
            If SerialPort.HardwareId.Contains(HardwareId) Then
                ports.Add(SerialPort)
            End If
        Next

        Return ports.AsReadOnly
    End Function

    Public Function ListUsbDevices(ByVal HardwareId As String) As ReadOnlyCollection(Of UsbDevice)
        Dim devices As New List(Of UsbDevice)
        For Each UsbDevice As UsbDevice In UsbDevices
            ' Matching works the same way as in ListSerialPorts.
            If UsbDevice.HardwareId.Contains(HardwareId) Then
                devices.Add(UsbDevice)
            End If
        Next
        Return devices.AsReadOnly
    End Function


    Private Const ARRAY_SIZE As Integer = 1024
    Public Function UninstallDriver(ByVal InfPath As String) As Boolean
        Return OsHardware.UninstallDriver(InfPath)
    End Function

End Class
