Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.ViewModels
Imports Xunit

''' <summary>
''' The sprint planning screen, built as ShellViewModel builds it for "sprint", and the sprint
''' rules of SprintProjectService it rests on. Completing with OpenRetrospective would ask
''' SprintLicense.EnsureLicensed, which opens a window, so closure results here leave it off.
''' </summary>
Public Class PlanningTests

    ''' <summary>
    ''' The create command opens the editor on a new sprint that is named "Sprint 1", is in Planning
    ''' and ends 14 days after today; the fake's Edit sets a goal and returns True, so the sprint is
    ''' kept and selected.
    ''' </summary>
    <Fact>
    Public Sub CreateSprintKeepsTheSprintTheEditorFilledAndDropsACancelledOne()
        Dim service = NewProjectService()
        Dim dialogs As New FakeDialogService()
        dialogs.Edit = Function(target)
                           DirectCast(target, Sprint).Goal = "Ship login"
                           Return True
                       End Function
        Dim planning = NewPlanning(service, dialogs)

        planning.CreateSprintCommand.Execute(Nothing)
        Dim created = Assert.Single(service.CurrentProject.Sprints)
        Assert.Equal(("Sprint 1", "Ship login", SprintStatus.Planning, Date.Today.AddDays(14)), (created.Name, created.Goal, created.Status, created.EndDate))
        Assert.Same(created, planning.SelectedSprint)
        Assert.Same(created, Assert.Single(planning.AllSprints))

        ' An editor that returns False discards the second sprint, leaving one in the project.
        dialogs.Edit = Function(target) False
        planning.CreateSprintCommand.Execute(Nothing)
        Assert.Single(service.CurrentProject.Sprints)
    End Sub

    <Fact>
    Public Sub AssignAndRemoveMoveItemsBetweenTheTwoPanels()
        Dim project As New SprintProject With {.Name = "Planning"}
        Dim item As New BacklogItem With {.Title = "Search", .StoryPoints = 5}
        project.Backlog.Add(item)
        Dim service = NewProjectService(project)
        ' The sprint exists before the screen is built, and the screen selects it when it is
        ' constructed, as the next assert shows.
        Dim sprint = service.CreateSprint("Sprint 1", String.Empty, Date.Today, Date.Today.AddDays(13))
        Dim planning = NewPlanning(service, New FakeDialogService())
        Assert.Same(sprint, planning.SelectedSprint)

        planning.AssignToSprintCommand.Execute(item)
        Assert.Empty(planning.ProductBacklogItems)
        Assert.Same(item, Assert.Single(planning.SprintBacklogItems))
        Assert.Equal((sprint.Id, SprintItemStatus.ToDo, 5), (item.SprintId.Value, item.Status, planning.CommittedPoints))

        ' Removing undoes each part of the assignment: the item is back in Backlog status, has no
        ' sprint Id and is gone from the sprint's ItemIds.
        planning.RemoveFromSprintCommand.Execute(item)
        Assert.Same(item, Assert.Single(planning.ProductBacklogItems))
        Assert.Empty(planning.SprintBacklogItems)
        Assert.Equal((False, SprintItemStatus.Backlog), (item.SprintId.HasValue, item.Status))
        Assert.Empty(sprint.ItemIds)

        ' Another project is loaded: the old sprint is no longer selected.
        service.CreateProject(New SprintProject With {.Name = "Other"})
        Assert.Null(planning.SelectedSprint)
        Assert.False(planning.HasSelectedSprint)
    End Sub

    <Fact>
    Public Sub StartSprintActivatesItAndNoSecondSprintCanStart()
        Dim project As New SprintProject With {.Name = "Start"}
        project.Backlog.Add(New BacklogItem With {.StoryPoints = 3})
        project.Backlog.Add(New BacklogItem With {.StoryPoints = 5})
        ' An item without story points adds nothing, so the committed total asserted below is 3 +
        ' 5 = 8.
        project.Backlog.Add(New BacklogItem())
        Dim service = NewProjectService(project)
        Dim first = service.CreateSprint("Sprint 1", String.Empty, Date.Today, Date.Today.AddDays(13))
        Dim second = service.CreateSprint("Sprint 2", String.Empty, Date.Today.AddDays(14), Date.Today.AddDays(27))
        ' Every item goes to the first sprint; the second sprint stays empty and in Planning.
        For Each item In project.Backlog
            service.AssignItemToSprint(item.Id, first.Id)
        Next
        Dim planning = NewPlanning(service, New FakeDialogService())

        ' The start command starts the selected sprint, here the first one, which records its
        ' committed points and a first burndown entry dated today with 8 points remaining and an
        ' ideal of 8.
        planning.StartSprintCommand.Execute(Nothing)
        Assert.Equal((SprintStatus.Active, 8), (first.Status, first.CommittedPoints))
        Dim startEntry = Assert.Single(first.DailyBurndown)
        Assert.Equal((Date.Today, 8, 8.0), (startEntry.Date, startEntry.RemainingPoints, startEntry.IdealRemaining))
        Assert.Same(first, planning.ActiveSprint)

        ' Only one sprint may be active at a time: the screen disables start for the second
        ' sprint, and the service throws when asked directly, leaving that sprint in Planning.
        planning.SelectedSprint = second
        Assert.False(planning.CanStartSprint)
        Assert.Throws(Of InvalidOperationException)(Sub() service.StartSprint(second.Id))
        Assert.Equal(SprintStatus.Planning, second.Status)
    End Sub

    <Fact>
    Public Sub StartSprintIsRefusedUnlessTheSprintIsPlannedWithValidDates()
        Dim service = NewProjectService()
        ' CreateSprint accepts a sprint whose start and end fall on the same day.
        Dim cancelled = service.CreateSprint("Cancelled", String.Empty, Date.Today, Date.Today)
        service.CancelSprint(cancelled.Id)
        Dim backwards = service.CreateSprint("Backwards", String.Empty, Date.Today, Date.Today)
        ' Setting EndDate after creation passes by the date check in CreateSprint, so StartSprint
        ' has to refuse the backwards dates itself.
        backwards.EndDate = Date.Today.AddDays(-1)

        Assert.Throws(Of InvalidOperationException)(Sub() service.StartSprint(cancelled.Id))
        Assert.Throws(Of InvalidOperationException)(Sub() service.StartSprint(backwards.Id))
        ' CreateSprint refuses an end before the start with ArgumentException, a different
        ' exception type from the InvalidOperationException thrown by StartSprint.
        Assert.Throws(Of ArgumentException)(Function() service.CreateSprint("Bad", String.Empty, Date.Today, Date.Today.AddDays(-1)))
        ' Neither refused start left an active sprint behind.
        Assert.Null(service.ActiveSprint)
    End Sub

    <Fact>
    Public Sub CompleteSprintAppliesTheClosureResult()
        Dim project As New SprintProject With {.Name = "Complete"}
        Dim done As New BacklogItem With {.Title = "Done", .StoryPoints = 3}
        Dim markDone As New BacklogItem With {.Title = "Mark done", .StoryPoints = 5}
        Dim returned As New BacklogItem With {.Title = "Return", .StoryPoints = 2}
        Dim cancelled As New BacklogItem With {.Title = "Cancel", .StoryPoints = 1}
        ' Named in no list of the closure result, this item ends up handled like the returned one.
        Dim unlisted As New BacklogItem With {.Title = "Unlisted", .StoryPoints = 8}
        For Each item In {done, markDone, returned, cancelled, unlisted}
            project.Backlog.Add(item)
        Next
        Dim service = NewProjectService(project)
        Dim sprint = service.CreateSprint("Sprint 1", String.Empty, Date.Today, Date.Today.AddDays(13))
        For Each item In project.Backlog
            service.AssignItemToSprint(item.Id, sprint.Id)
        Next
        service.StartSprint(sprint.Id)
        ' Marked Done while the sprint runs, this item counts as completed without being named in
        ' the closure result.
        done.Status = SprintItemStatus.Done
        ' The fake supplies this closure result to the complete command; Confirmed is True, and
        ' the three lists each name one item.
        Dim dialogs As New FakeDialogService With {
            .ClosureResult = New SprintClosureResult With {
                .Confirmed = True,
                .MarkDoneItemIds = New List(Of Guid) From {markDone.Id},
                .ReturnToBacklogItemIds = New List(Of Guid) From {returned.Id},
                .CancelItemIds = New List(Of Guid) From {cancelled.Id}}}
        Dim planning = NewPlanning(service, dialogs)

        planning.CompleteSprintCommand.Execute(Nothing)
        ' Completed points are the 3 of the item already done plus the 5 of the item marked done
        ' here, giving 8; the 2 returned, 1 cancelled and 8 unlisted points do not count.
        Assert.Equal((SprintStatus.Completed, 8), (sprint.Status, sprint.CompletedPoints))
        ' A marked-done item keeps its sprint and takes today's date as its completion date.
        Assert.Equal((sprint.Id, SprintItemStatus.Done, Date.Today), (markDone.SprintId.Value, markDone.Status, markDone.CompletedDate.Value))
        Assert.Equal(sprint.Id, done.SprintId)
        ' A cancelled item is removed from the backlog, whereas returned items stay in it.
        Assert.DoesNotContain(cancelled, project.Backlog)
        For Each item In {returned, unlisted}
            Assert.Equal((False, SprintItemStatus.Backlog), (item.SprintId.HasValue, item.Status))
        Next
        Assert.Null(service.ActiveSprint)
        ' The completed sprint's velocity of 8 is the only value in the screen's list of the last
        ' five velocities.
        Assert.Equal({8}, planning.Last5SprintVelocities)
    End Sub

    <Fact>
    Public Sub RolloverGoesToTheNextPlannedSprintOrBackToTheBacklog()
        Dim project As New SprintProject With {.Name = "Rollover"}
        Dim first As New BacklogItem With {.Title = "First", .Status = SprintItemStatus.InProgress}
        Dim second As New BacklogItem With {.Title = "Second", .Status = SprintItemStatus.InProgress}
        project.Backlog.Add(first)
        project.Backlog.Add(second)
        Dim service = NewProjectService(project)
        Dim sprint1 = service.CreateSprint("Sprint 1", String.Empty, Date.Today, Date.Today.AddDays(13))
        Dim sprint2 = service.CreateSprint("Sprint 2", String.Empty, Date.Today.AddDays(14), Date.Today.AddDays(27))
        service.AssignItemToSprint(first.Id, sprint1.Id)
        service.AssignItemToSprint(second.Id, sprint1.Id)
        service.StartSprint(sprint1.Id)

        ' Only the first item is rolled over; the second, named nowhere, goes back to the backlog.
        service.CompleteSprint(sprint1.Id, New SprintClosureResult With {.Confirmed = True, .RolloverItemIds = New List(Of Guid) From {first.Id}})
        Assert.Equal((sprint2.Id, SprintItemStatus.ToDo, 1, sprint1.Id), (first.SprintId.Value, first.Status, first.RolloverCount, first.OriginalSprintId.Value))
        Assert.Equal({first.Id}, sprint2.ItemIds)
        Assert.Equal((False, SprintItemStatus.Backlog), (second.SprintId.HasValue, second.Status))

        service.AssignItemToSprint(second.Id, sprint2.Id)
        service.StartSprint(sprint2.Id)
        ' With no later planned sprint to receive it, the rolled item returns to the backlog, and
        ' its RolloverCount stays at 0.
        service.CompleteSprint(sprint2.Id, New SprintClosureResult With {.Confirmed = True, .RolloverItemIds = New List(Of Guid) From {second.Id}})
        Assert.Equal((False, 0), (second.SprintId.HasValue, second.RolloverCount))
    End Sub

    <Fact>
    Public Sub CancelSprintReturnsEveryItemToTheBacklog()
        Dim project As New SprintProject With {.Name = "Cancel"}
        Dim open As New BacklogItem With {.Title = "Open"}
        Dim done As New BacklogItem With {.Title = "Done"}
        project.Backlog.Add(open)
        project.Backlog.Add(done)
        Dim service = NewProjectService(project)
        Dim sprint = service.CreateSprint("Sprint 1", String.Empty, Date.Today, Date.Today.AddDays(13))
        service.AssignItemToSprint(open.Id, sprint.Id)
        service.AssignItemToSprint(done.Id, sprint.Id)
        service.StartSprint(sprint.Id)
        ' An item finished during the sprint is still sent back to the backlog when the sprint is
        ' cancelled.
        done.Status = SprintItemStatus.Done
        Dim planning = NewPlanning(service, New FakeDialogService())

        planning.CancelSprintCommand.Execute(Nothing)
        Assert.Equal(SprintStatus.Cancelled, sprint.Status)
        Assert.Empty(sprint.ItemIds)
        For Each item In {open, done}
            Assert.Equal((False, SprintItemStatus.Backlog), (item.SprintId.HasValue, item.Status))
        Next
        Assert.Equal(2, planning.ProductBacklogItems.Count)
        ' A cancelled sprint cannot be cancelled again and takes no new items; both attempts throw
        ' InvalidOperationException.
        Assert.False(planning.CanCancelSprint)
        Assert.Throws(Of InvalidOperationException)(Sub() service.CancelSprint(sprint.Id))
        Assert.Throws(Of InvalidOperationException)(Sub() service.AssignItemToSprint(open.Id, sprint.Id))
    End Sub

    ''' <summary>
    ''' Built as ShellViewModel.OnNavigate builds it, with a navigation service that builds nothing.
    ''' </summary>
    Private Shared Function NewPlanning(service As SprintProjectService, dialogs As FakeDialogService) As SprintPlanningViewModel
        ' The navigation factory returns Nothing for every view model type it is asked for, so no
        ' other screen is built.
        Return New SprintPlanningViewModel(service, dialogs, New SprintNavigationService(Function(viewModelType) Nothing))
    End Function

End Class
