Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.ViewModels
Imports Xunit

''' <summary>
''' The dialog service's Edit delegate decides whether the epic editor is accepted, and Confirm
''' answers the delete prompt.
''' </summary>
Public Class EpicTests

    <Fact>
    Public Sub EpicIsAddedEditedAndDeletedAndItsItemsLoseTheLink()
        Dim service = NewProjectService()
        ' Edit renames the target and returns True, so the editor counts as accepted.
        Dim dialog As New FakeDialogService With {.Edit = Function(target) Named(target, "Checkout")}
        Dim board As New EpicBoardViewModel(service, dialog, New MetricsService())

        ' Adding opens the editor on a new epic, which is kept because Edit accepted it.
        board.AddEpicCommand.Execute(Nothing)
        Dim epic = Assert.Single(service.CurrentProject.Epics)
        Assert.Equal("Checkout", Assert.Single(board.FilteredEpics).Epic.Name)

        dialog.Edit = Function(target) Named(target, "Payments")
        ' Editing changes the same epic object in place rather than replacing it.
        board.EditEpicCommand.Execute(board.AllEpics(0))
        Assert.Equal("Payments", epic.Name)

        Dim item As New BacklogItem With {.Title = "Card form", .EpicId = epic.Id}
        service.CurrentProject.Backlog.Add(item)
        ' Deleting also clears EpicId on items linked to the epic, so no item points at a missing
        ' epic.
        board.DeleteEpicCommand.Execute(board.AllEpics(0))
        Assert.Empty(service.CurrentProject.Epics)
        Assert.Empty(board.AllEpics)
        Assert.Null(item.EpicId)
    End Sub

    <Fact>
    Public Sub CancelledEditorAndRefusedDeletionChangeNothing()
        Dim service = NewProjectService()
        ' Edit returns False and Confirm is False, so the add is dropped and the deletion is
        ' refused.
        Dim board As New EpicBoardViewModel(service, New FakeDialogService With {.Edit = Function(target) False, .Confirm = False}, New MetricsService())

        board.AddEpicCommand.Execute(Nothing)
        Assert.Empty(service.CurrentProject.Epics)

        Dim epic As New Epic With {.Name = "Kept"}
        service.CurrentProject.Epics.Add(epic)
        Dim item As New BacklogItem With {.EpicId = epic.Id}
        service.CurrentProject.Backlog.Add(item)
        board.DeleteEpicCommand.Execute(Assert.Single(board.AllEpics))
        Assert.Same(epic, Assert.Single(service.CurrentProject.Epics))
        ' The refused delete leaves the item's link to the epic in place.
        Assert.Equal(epic.Id, item.EpicId)
    End Sub

    ''' <summary>
    ''' Only completed sprints make the velocity: 4 and 6 average to 5, and 13 points left give 2.6
    ''' sprints. Unpointed items count as items but add no points.
    ''' </summary>
    <Fact>
    Public Sub ForecastDividesRemainingPointsByTheAverageVelocity()
        Dim project As New SprintProject With {.Name = "Forecast"}
        project.Sprints.Add(New Sprint With {.SprintNumber = 1, .Status = SprintStatus.Completed, .CompletedPoints = 4})
        project.Sprints.Add(New Sprint With {.SprintNumber = 2, .Status = SprintStatus.Completed, .CompletedPoints = 6})
        ' An active sprint is left out of the velocity, so its 50 points change nothing.
        project.Sprints.Add(New Sprint With {.SprintNumber = 3, .Status = SprintStatus.Active, .CompletedPoints = 50})
        Dim epic As New Epic With {.Name = "Search"}
        project.Epics.Add(epic)
        project.Backlog.Add(New BacklogItem With {.EpicId = epic.Id, .StoryPoints = 8, .Status = SprintItemStatus.Done})
        project.Backlog.Add(New BacklogItem With {.EpicId = epic.Id, .StoryPoints = 13})
        ' An item with no points still counts, which makes 3 items with 8 + 13 + 0 = 21 points.
        project.Backlog.Add(New BacklogItem With {.EpicId = epic.Id})
        ' An item outside the epic adds nothing to the epic's totals.
        project.Backlog.Add(New BacklogItem With {.StoryPoints = 40})

        Dim board As New EpicBoardViewModel(NewProjectService(project), New FakeDialogService(), New MetricsService())

        Dim summary = Assert.Single(board.AllEpics)
        Assert.Equal(5.0, board.AverageVelocity)
        Assert.Equal((21, 8, 3), (summary.TotalPoints, summary.CompletedPoints, summary.ItemCount))
        ' 21 − 8 = 13 points remain, and 13 / 5 = 2.6, checked to six decimal places.
        Assert.Equal(2.6, summary.ForecastedSprintsRemaining, 6)
    End Sub

    <Fact>
    Public Sub WithoutACompletedSprintTheForecastStaysZero()
        Dim project As New SprintProject With {.Name = "No velocity"}
        Dim epic As New Epic With {.Name = "Search"}
        project.Epics.Add(epic)
        ' With no completed sprint there is no velocity, and the forecast is expected to be 0.
        project.Backlog.Add(New BacklogItem With {.EpicId = epic.Id, .StoryPoints = 13})

        Dim board As New EpicBoardViewModel(NewProjectService(project), New FakeDialogService(), New MetricsService())

        Assert.Equal(0.0, Assert.Single(board.AllEpics).ForecastedSprintsRemaining)
    End Sub

    Private Shared Function Named(target As Object, name As String) As Boolean
        ' DirectCast throws InvalidCastException for any target that is not an Epic.
        DirectCast(target, Epic).Name = name
        Return True
    End Function

End Class
