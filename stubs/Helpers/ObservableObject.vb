' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.Helpers), which cannot be had here.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Helpers

    ''' <summary>
    ''' Base class for objects that report property changes. It has no public properties, so the
    ''' models that inherit it serialize only their own.
    ''' </summary>
    Public MustInherit Class ObservableObject
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Stores the value and raises PropertyChanged; returns True only when the value changed.
        ''' </summary>
        Protected Function SetProperty(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
            If EqualityComparer(Of T).Default.Equals(field, value) Then Return False
            field = value
            OnPropertyChanged(propertyName)
            Return True
        End Function

        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace
