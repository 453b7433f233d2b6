' Gives derived classes a way to raise INotifyPropertyChanged events, defaulting the property name
' to the calling member when none is passed.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class ObservableObject : Implements INotifyPropertyChanged
    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
