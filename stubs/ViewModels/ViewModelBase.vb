' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.ViewModels.Base), which cannot be had here.
Imports Phantom_Planner.Helpers

Namespace ViewModels.Base

    ''' <summary>
    ''' Base class of the view models.
    ''' </summary>
    Public MustInherit Class ViewModelBase
        Inherits ObservableObject

        ''' <summary>
        ''' Returns the validation error of a property, or Nothing when it is valid.
        ''' </summary>
        Protected Overridable Function ValidateProperty(propertyName As String) As String
            Return Nothing
        End Function

        ''' <summary>
        ''' Subscribes the handler to the named event of the source (an event declared As
        ''' EventHandler). The handler is not called on subscribe.
        ''' </summary>
        Protected Sub ListenTo(Of TSource)(source As TSource, eventName As String, handler As EventHandler(Of EventArgs))
            Dim info = GetType(TSource).GetEvent(eventName)
            If info Is Nothing Then Throw New ArgumentException($"{GetType(TSource).Name} has no event {eventName}.", NameOf(eventName))
            info.AddEventHandler(source, [Delegate].CreateDelegate(info.EventHandlerType, handler, NameOf(handler.Invoke)))
        End Sub

    End Class

End Namespace
