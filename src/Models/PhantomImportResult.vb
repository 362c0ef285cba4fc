' Carries the outcome of an import review back to the caller: Confirmed reports acceptance, and
' the four collections start empty, so items can be added without null checks.
Imports System.Collections.ObjectModel

Namespace Models

    ''' <summary>
    ''' Result returned by the import review dialog.
    ''' </summary>
    Public Class PhantomImportResult
        Public Property Confirmed As Boolean
        Public Property ImportedBacklogItems As New ObservableCollection(Of BacklogItem)
        Public Property ImportedTeamMembers As New ObservableCollection(Of TeamMember)
        Public Property ImportedEpics As New ObservableCollection(Of Epic)
        Public Property ImportedTags As New List(Of String)
    End Class

End Namespace
