' Scans the hub for devices, probing Keller at addresses 1 to 99 by Modbus initialization and
' SatSystems at 1 to 254 by a model query; Analox is probed only if neither answered. An answering
' address sets its bit in _HubType and adds a Slave. A failing address removes its Slave, so a
' rescan drops devices that went silent. The port is opened if closed, and it is closed at the end
' even if it was already open on entry.
Imports System.Threading.Tasks

Partial Public Class SerialHub

    ''' <summary>
    ''' A value type, so Contains and Remove match entries by Type and Address.
    ''' </summary>
    Public Structure Slave
        Public Type As SlaveType
        Public Address As UInt16
    End Structure

    ''' <summary>
    ''' Has no Await, so the whole scan runs on the caller's thread before the Task is returned.
    ''' </summary>
    Public Async Function ListSensors() As Task
        If Not IsOpen Then
            Open()
        End If

        For i As Integer = 1 To 100 - 1
            Dim slave As New Slave With {
                .Type = SlaveType.KellerDepthmeter,
                .Address = CUShort(i)
            }
            Try
                Keller_InitializeSlave(CUShort(i))
                If (HubType And SerialHubType.KellerDepthmeter) = 0 Then
                    _HubType += SerialHubType.KellerDepthmeter
                End If
                If Not _Slaves.Contains(slave) Then
                    _Slaves.Add(slave)
                End If
            Catch ex As Exception
                If _Slaves.Contains(slave) Then
                    _Slaves.Remove(slave)
                End If
            End Try
        Next

        For i As Integer = 1 To 255 - 1
            Dim slave As New Slave With {
                .Type = SlaveType.SatSystemsGasSensor,
                .Address = CUShort(i)
            }
            Try
                Dim model As String = SatSystems_GetModel(CUShort(i))
                If Not model Is Nothing Then
                    If (HubType And SerialHubType.SatSystemsGasSensor) = 0 Then
                        _HubType += SerialHubType.SatSystemsGasSensor
                    End If
                    If Not _Slaves.Contains(slave) Then
                        _Slaves.Add(slave)
                    End If
                Else
                    If _Slaves.Contains(slave) Then
                        _Slaves.Remove(slave)
                    End If
                End If
            Catch ex As Exception
                If _Slaves.Contains(slave) Then
                    _Slaves.Remove(slave)
                End If
            End Try
        Next

        ' Analox is probed only when no addressed device answered. The probes have consumed its
        ' broadcasts, so this waits about one broadcast period for a fresh line.
        If Slaves.Count = 0 Then
            Threading.Thread.Sleep(1200)
            If Not Analox_GetReadings().IsEmpty Then
                If (HubType And SerialHubType.AnaloxGasSensor) = 0 Then
                    ' Assigns rather than adds, replacing any bits left from an earlier scan.
                    _HubType = SerialHubType.AnaloxGasSensor
                End If
            End If
        End If

        If IsOpen Then
            Close()
        End If
    End Function

End Class
