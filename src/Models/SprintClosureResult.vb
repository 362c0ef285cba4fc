' Carries the choices made when closing a sprint. Four Guid lists, each starting empty, sort item
' ids by outcome, and nothing here stops an id from appearing in more than one list.
Namespace Models

    ''' <summary>
    ''' Result returned by the sprint closure dialog.
    ''' </summary>
    Public Class SprintClosureResult
        Public Property Confirmed As Boolean
        Public Property RolloverItemIds As New List(Of Guid)
        Public Property ReturnToBacklogItemIds As New List(Of Guid)
        Public Property MarkDoneItemIds As New List(Of Guid)
        Public Property CancelItemIds As New List(Of Guid)
        Public Property OpenRetrospective As Boolean
    End Class

End Namespace
