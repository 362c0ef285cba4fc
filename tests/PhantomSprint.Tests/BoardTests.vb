Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.ViewModels
Imports Xunit

''' <summary>
''' The sprint board, built as ShellViewModel builds it for "board", over a project with the Scrum
''' columns the new-project wizard gives (To Do, In Progress, In Review, Done) and an active sprint.
''' </summary>
Public Class BoardTests

    <Fact>
    Public Sub ActiveSprintItemsLandInTheColumnOfTheirStatus()
        ' Builds the project with the four Scrum columns that the column-order check below relies
        ' on.
        Dim project = NewBoardProject()
        Dim toDo As New BacklogItem With {.Title = "To do", .StoryPoints = 3}
        Dim review As New BacklogItem With {.Title = "Review", .StoryPoints = 5}
        Dim notInSprint As New BacklogItem With {.Title = "Elsewhere"}
        Dim service = StartSprintWith(project, toDo, review)
        ' The status is changed after the sprint starts but before the board is built, so the
        ' board must read it when it is constructed.
        review.Status = SprintItemStatus.InReview
        ' Added after the sprint started and never assigned, so it has no sprint and must not
        ' appear in any column, even though it is in the backlog.
        project.Backlog.Add(notInSprint)

        Dim board As New SprintBoardViewModel(service, New FakeDialogService())
        ' Columns are expected in the order the Scrum template gives them, one for each status the
        ' template maps.
        Assert.Equal({"To Do", "In Progress", "In Review", "Done"}, board.Columns.Select(Function(c) c.ColumnName))
        Assert.Equal({toDo}, Column(board, SprintItemStatus.ToDo).Items)
        Assert.Equal({review}, Column(board, SprintItemStatus.InReview).Items)
        Assert.Empty(Column(board, SprintItemStatus.InProgress).Items)
        ' Committed points are 3 + 5 = 8 from the two sprint items; the In Review column totals
        ' only its own item's 5.
        Assert.Equal((8, 5), (board.CommittedPoints, Column(board, SprintItemStatus.InReview).TotalStoryPoints))
    End Sub

    <Fact>
    Public Sub MoveItemToStatusMovesItAndStampsTheDates()
        ' Moving into In Progress stamps the start, moving to Done stamps completion, and moving
        ' back out of Done clears completion again.
        Dim project = NewBoardProject()
        Dim item As New BacklogItem With {.Title = "Move me", .StoryPoints = 5}
        Dim service = StartSprintWith(project, item)
        Dim board As New SprintBoardViewModel(service, New FakeDialogService())
        ' The command is taken from the To Do column, but its target comes from the status in its
        ' parameter, so one command serves every move here.
        Dim move = Column(board, SprintItemStatus.ToDo).MoveItemToStatusCommand

        ' The parameter is an object array of the item and then the target status.
        move.Execute(New Object() {item, SprintItemStatus.InProgress})
        Assert.Equal((SprintItemStatus.InProgress, Date.Today), (item.Status, item.StartedDate.Value))
        Assert.Equal({item}, Column(board, SprintItemStatus.InProgress).Items)

        move.Execute(New Object() {item, SprintItemStatus.Done})
        Assert.Equal(Date.Today, item.CompletedDate.Value)
        Assert.Equal({item}, Column(board, SprintItemStatus.Done).Items)
        ' A move takes the item out of its old column, so it never shows in two columns.
        Assert.Empty(Column(board, SprintItemStatus.InProgress).Items)
        Assert.Equal(5, board.CompletedPoints)

        ' Leaving Done must undo the completion: the date goes back to Nothing and completed
        ' points fall from 5 to 0.
        move.Execute(New Object() {item, SprintItemStatus.InReview})
        Assert.Null(item.CompletedDate)
        Assert.Equal(0, board.CompletedPoints)
    End Sub

    <Fact>
    Public Sub BlockItemTakesTheItemOffTheColumnsWithAReason()
        ' The Scrum columns have none mapped to Blocked, so a blocked item drops off the board
        ' entirely.
        Dim project = NewBoardProject()
        Dim blocked As New BacklogItem With {.Title = "Blocked"}
        Dim movedToBlocked As New BacklogItem With {.Title = "Moved to blocked"}
        Dim service = StartSprintWith(project, blocked, movedToBlocked)
        Dim board As New SprintBoardViewModel(service, New FakeDialogService())

        board.BlockItemCommand.Execute(blocked)
        ' Blocking by a column move must end the same way as the block command, including the
        ' reason text asserted below.
        board.MoveItemToColumnCommand.Execute(New Object() {movedToBlocked, SprintItemStatus.Blocked})
        For Each item In {blocked, movedToBlocked}
            Assert.Equal((SprintItemStatus.Blocked, "Blocked"), (item.Status, item.BlockedReason))
            Assert.Null(item.CompletedDate)
        Next
        ' No column may still hold either blocked item.
        Assert.All(board.Columns, Sub(c) Assert.Empty(c.Items))
    End Sub

    <Fact>
    Public Sub BoardFollowsTheSprintStartedAndCompletedAfterItWasBuilt()
        ' The board is built while the sprint is only planned, then must follow the later start
        ' and completion without being rebuilt.
        Dim project = NewBoardProject()
        Dim item As New BacklogItem With {.Title = "Item"}
        project.Backlog.Add(item)
        Dim service = NewProjectService(project)
        Dim sprint = service.CreateSprint("Sprint 1", String.Empty, Date.Today, Date.Today.AddDays(13))
        service.AssignItemToSprint(item.Id, sprint.Id)
        Dim board As New SprintBoardViewModel(service, New FakeDialogService())
        ' With no active sprint the board shows no columns at all.
        Assert.Empty(board.Columns)

        service.StartSprint(sprint.Id)
        Assert.Equal({item}, Column(board, SprintItemStatus.ToDo).Items)

        ' A confirmed result with no item lists is enough to close the sprint.
        service.CompleteSprint(sprint.Id, New SprintClosureResult With {.Confirmed = True})
        Assert.False(board.HasActiveSprint)
        Assert.Empty(board.Columns)
    End Sub

    Private Shared Function NewBoardProject() As SprintProject
        Return New SprintProject With {
            .Name = "Board",
            .BoardColumns = New SprintTemplateService().GetDefaultBoardColumns(MethodologyTemplate.Scrum)}
    End Function

    ''' <summary>
    ''' Puts the items in a new sprint and starts it; the items are then in To Do.
    ''' </summary>
    Private Shared Function StartSprintWith(project As SprintProject, ParamArray items As BacklogItem()) As SprintProjectService
        ' Assignment goes by item Id, so each item is put in the project's backlog before the
        ' service is built over the project.
        For Each item In items
            project.Backlog.Add(item)
        Next
        Dim service = NewProjectService(project)
        ' The sprint runs 14 days, from today through today plus 13.
        Dim sprint = service.CreateSprint("Sprint 1", String.Empty, Date.Today, Date.Today.AddDays(13))
        For Each item In items
            service.AssignItemToSprint(item.Id, sprint.Id)
        Next
        ' The sprint is started only after every item is assigned, so all of them open in To Do.
        service.StartSprint(sprint.Id)
        Return service
    End Function

    Private Shared Function Column(board As SprintBoardViewModel, status As SprintItemStatus) As SprintBoardColumnViewModel
        ' Single throws when no column or more than one column maps the status, so this helper
        ' only suits statuses the template maps once.
        Return board.Columns.Single(Function(c) c.MappedStatus = status)
    End Function

End Class
