' Prepares a sprint-closure dialog by splitting the given sprint's backlog items into finished and
' unfinished ones. This happens once, in the constructor. Each unfinished item gets a row whose
' action starts as rolling into the next sprint and can be changed by the user. BuildClosureResult
' then reads the rows and the retrospective choice and packs the item IDs into one list per chosen
' action. The sprint and project are fixed at construction, and later backlog changes are not
' reloaded.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums

Namespace ViewModels
Public Class SprintClosureViewModel
    Inherits ViewModelBase

    Private ReadOnly _sprint As Sprint
    Private ReadOnly _project As SprintProject
    Private _completedItems As New ObservableCollection(Of BacklogItem)
    Private _incompleteItems As New ObservableCollection(Of IncompleteItemRow)
    ''' <summary>
    ''' The retrospective option starts switched on.
    ''' </summary>
    Private _openRetrospective As Boolean = True

    Public Sub New(sprint As Sprint, project As SprintProject)
        _sprint = sprint
        _project = project
        LoadItems()
    End Sub

    ' ========== PROPERTIES ==========

    Public ReadOnly Property SprintName As String
        Get
            Return _sprint.Name
        End Get
    End Property

    Public ReadOnly Property StartDate As Date
        Get
            Return _sprint.StartDate
        End Get
    End Property

    Public ReadOnly Property EndDate As Date
        Get
            Return _sprint.EndDate
        End Get
    End Property

    Public ReadOnly Property CommittedPoints As Integer
        Get
            Return _sprint.CommittedPoints
        End Get
    End Property

    Public ReadOnly Property CompletedPointsCount As Integer
        Get
            ' Sums only completed items that have points, so items of 3, 5 and one unestimated
            ' give 8. It reflects the items captured at construction.
            Return _completedItems.Where(Function(b) b.StoryPoints.HasValue).Sum(Function(b) b.StoryPoints.GetValueOrDefault())
        End Get
    End Property

    Public ReadOnly Property CompletedItems As ObservableCollection(Of BacklogItem)
        Get
            Return _completedItems
        End Get
    End Property

    Public ReadOnly Property IncompleteItems As ObservableCollection(Of IncompleteItemRow)
        Get
            Return _incompleteItems
        End Get
    End Property

    Public Property OpenRetrospective As Boolean
        Get
            Return _openRetrospective
        End Get
        Set(value As Boolean)
            SetProperty(_openRetrospective, value, NameOf(OpenRetrospective))
        End Set
    End Property

    ' ========== PRIVATE METHODS ==========

    Private Sub LoadItems()
        For Each item In _project.Backlog.Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = _sprint.Id)
            ' Only Done counts as complete; every other status, Blocked included, lands in the
            ' incomplete rows.
            If item.Status = SprintItemStatus.Done Then
                _completedItems.Add(item)
            Else
                Dim row = New IncompleteItemRow() With {
                    .BacklogItem = item,
                    .SelectedAction = ClosureAction.RollToNextSprint
                }
                _incompleteItems.Add(row)
            End If
        Next
    End Sub

    ' ========== PUBLIC METHOD ==========

    Public Function BuildClosureResult() As SprintClosureResult
        ' Confirmed is always True here, and all four lists start empty rather than Nothing.
        Dim result = New SprintClosureResult() With {
            .Confirmed = True,
            .OpenRetrospective = _openRetrospective,
            .RolloverItemIds = New List(Of Guid)(),
            .ReturnToBacklogItemIds = New List(Of Guid)(),
            .MarkDoneItemIds = New List(Of Guid)(),
            .CancelItemIds = New List(Of Guid)()
        }

        For Each row In _incompleteItems
            ' Each row adds its item ID to at most one list. Completed items appear in none, and a
            ' SelectedAction outside these four cases leaves its item unlisted.
            Select Case row.SelectedAction
                Case ClosureAction.RollToNextSprint
                    result.RolloverItemIds.Add(row.BacklogItem.Id)
                Case ClosureAction.ReturnToBacklog
                    result.ReturnToBacklogItemIds.Add(row.BacklogItem.Id)
                Case ClosureAction.MarkDone
                    result.MarkDoneItemIds.Add(row.BacklogItem.Id)
                Case ClosureAction.Cancel
                    result.CancelItemIds.Add(row.BacklogItem.Id)
            End Select
        Next

        Return result
    End Function
End Class

End Namespace
