' Pairs a backlog item with the closure action chosen for it.
Imports Phantom_Sprint.Models

Namespace ViewModels
    Public Class IncompleteItemRow
        Public Property BacklogItem As BacklogItem
        Public Property SelectedAction As ClosureAction
    End Class
End Namespace
