' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.Helpers), which cannot be had here.
Imports System.Collections
Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace Helpers

    ''' <summary>
    ''' Calls back on every property change of a project and of every object reachable through its
    ''' properties and collections. Items added later are hooked, removed ones unhooked, and no
    ''' callback runs after Dispose.
    ''' </summary>
    Public NotInheritable Class ProjectChangeTracker
        Implements IDisposable

        Private ReadOnly _root As Object
        Private ReadOnly _onChange As Action
        Private ReadOnly _hooked As New HashSet(Of Object)(ReferenceEqualityComparer.Instance)
        Private _disposed As Boolean

        Public Sub New(project As Object, onChange As Action)
            _root = project
            _onChange = onChange
            Hook(project)
        End Sub

        Private Sub Hook(target As Object)
            If target Is Nothing OrElse TypeOf target Is String OrElse target.GetType().IsValueType OrElse Not _hooked.Add(target) Then Return
            Dim notifier = Model(target)
            If notifier IsNot Nothing Then AddHandler notifier.PropertyChanged, AddressOf OnPropertyChanged
            Dim collection = TryCast(target, INotifyCollectionChanged)
            If collection IsNot Nothing Then AddHandler collection.CollectionChanged, AddressOf OnCollectionChanged
            For Each child In Children(target)
                Hook(child)
            Next
        End Sub

        Private Sub Unhook(target As Object)
            If target Is Nothing OrElse Not _hooked.Remove(target) Then Return
            Dim notifier = Model(target)
            If notifier IsNot Nothing Then RemoveHandler notifier.PropertyChanged, AddressOf OnPropertyChanged
            Dim collection = TryCast(target, INotifyCollectionChanged)
            If collection IsNot Nothing Then RemoveHandler collection.CollectionChanged, AddressOf OnCollectionChanged
            For Each child In Children(target)
                Unhook(child)
            Next
        End Sub

        ''' <summary>
        ''' The target as a model that reports its property changes, or Nothing for a collection:
        ''' an ObservableCollection also raises PropertyChanged (Count, Item[]) for every change
        ''' its CollectionChanged already reports.
        ''' </summary>
        Private Shared Function Model(target As Object) As INotifyPropertyChanged
            Return If(TypeOf target Is IEnumerable, Nothing, TryCast(target, INotifyPropertyChanged))
        End Function

        ''' <summary>
        ''' The items of a collection, and the reference-typed property values of a model.
        ''' </summary>
        Private Shared Iterator Function Children(target As Object) As IEnumerable(Of Object)
            If Model(target) IsNot Nothing Then
                For Each prop In target.GetType().GetProperties()
                    If prop.CanRead AndAlso prop.GetIndexParameters().Length = 0 AndAlso Not prop.PropertyType.IsValueType Then
                        Yield prop.GetValue(target)
                    End If
                Next
            End If
            If TypeOf target Is IEnumerable Then
                For Each item In DirectCast(target, IEnumerable).Cast(Of Object)().ToList()
                    Yield item
                Next
            End If
        End Function

        Private Sub OnPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If _disposed Then Return
            ' A replaced collection or child object is hooked, so edits inside it are seen too.
            Dim prop = If(String.IsNullOrEmpty(e.PropertyName), Nothing, sender.GetType().GetProperty(e.PropertyName))
            If prop IsNot Nothing AndAlso prop.CanRead AndAlso prop.GetIndexParameters().Length = 0 AndAlso Not prop.PropertyType.IsValueType Then
                Hook(prop.GetValue(sender))
            End If
            _onChange()
        End Sub

        Private Sub OnCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            If _disposed Then Return
            If e.Action = NotifyCollectionChangedAction.Reset Then
                ' A cleared collection names no removed items, so the whole graph is hooked anew.
                UnhookAll()
                Hook(_root)
            Else
                If e.OldItems IsNot Nothing Then
                    For Each item In e.OldItems
                        Unhook(item)
                    Next
                End If
                If e.NewItems IsNot Nothing Then
                    For Each item In e.NewItems
                        Hook(item)
                    Next
                End If
            End If
            _onChange()
        End Sub

        Private Sub UnhookAll()
            For Each target In _hooked.ToList()
                Unhook(target)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
            UnhookAll()
        End Sub

    End Class

End Namespace
