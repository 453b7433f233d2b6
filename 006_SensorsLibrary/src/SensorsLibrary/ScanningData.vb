' Holds the state of a sensor scan for display: whether a scan is running, how far it has got, and
' a threshold. Code inside the library changes the values through the Friend setters. Outside code
' reads Scanning and ScanProgress and learns of changes through PropertyChanged, while the
' threshold is neither public nor announced.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace SensorsLibrary
Public Class ScanningData : Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Handlers run on the calling thread, and every SetScanning or SetScanProgress call raises the
    ''' event, even when the value has not changed.
    ''' </summary>
    Public Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _scanning As Boolean
    Private _scanProgress As Single
    Private _threshold As Single

    Public ReadOnly Property Scanning As Boolean
        Get
            Return _scanning
        End Get
    End Property

    Public ReadOnly Property ScanProgress As Single
        Get
            Return _scanProgress
        End Get
    End Property

    Friend Function GetThreshold() As Single
        Return _threshold
    End Function

    Friend Sub SetThreshold(value As Single)
        _threshold = value
    End Sub

    Friend Function GetScanning() As Boolean
        Return _scanning
    End Function

    Friend Sub SetScanning(value As Boolean)
        _scanning = value
        NotifyPropertyChanged(NameOf([Scanning]))
    End Sub

    Friend Function GetScanProgress() As Single
        Return _scanProgress
    End Function

    Friend Sub SetScanProgress(value As Single)
        _scanProgress = value
        NotifyPropertyChanged(NameOf([ScanProgress]))
    End Sub

End Class
End Namespace
