Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.ViewModels
Imports Xunit

Public Class ShellTests

    ''' <summary>
    ''' The sidebar's review key opens the sprint review on the newest completed sprint, whose
    ''' notes are saved into that sprint's retrospective.
    ''' </summary>
    <Fact>
    Public Sub ReviewRouteOpensTheSprintReview()
        Dim project As New SprintProject With {.Name = "Shell"}
        ' The older sprint ended 20 days ago and the newer one 6 days ago. Review must open on the
        ' newer one.
        Dim older As New Sprint With {.Name = "Sprint 1", .SprintNumber = 1, .Status = SprintStatus.Completed, .EndDate = Date.Today.AddDays(-20)}
        Dim newer As New Sprint With {.Name = "Sprint 2", .SprintNumber = 2, .Status = SprintStatus.Completed, .EndDate = Date.Today.AddDays(-6), .CommittedPoints = 8, .CompletedPoints = 5}
        project.Sprints.Add(older)
        project.Sprints.Add(newer)
        project.Backlog.Add(New BacklogItem With {.Title = "Shipped", .SprintId = newer.Id, .Status = SprintItemStatus.Done, .StoryPoints = 5})
        project.Backlog.Add(New BacklogItem With {.Title = "Dropped", .SprintId = newer.Id, .Status = SprintItemStatus.ToDo, .StoryPoints = 3})
        Dim projectService = NewProjectService(project)
        ' The factory returns Nothing for every type, yet the shell still shows a review screen,
        ' as the next assertion checks.
        Dim navigation As New SprintNavigationService(Function(vmType) Nothing)
        Dim shell As New ShellViewModel(projectService, navigation, New FakeDialogService(), New SprintSettingsService(), New MetricsService())

        shell.NavigateCommand.Execute("review")

        Dim review = Assert.IsType(Of SprintReviewViewModel)(shell.CurrentViewModel)
        ' Velocity is the sprint's CompletedPoints (5), and committed is its CommittedPoints (8).
        Assert.Equal(("Sprint 2", 8, 5), (review.SprintName, review.SprintCommitted, review.SprintVelocity))
        Assert.Equal("Shipped", Assert.Single(review.CompletedItems).Title)
        review.ReviewNotes = "Demo went well"
        review.SaveReviewNotesCommand.Execute(Nothing)
        ' The sprint had no retrospective before, so saving the notes creates exactly one, tied to
        ' the newer sprint.
        Dim retro = Assert.Single(project.Retrospectives)
        Assert.Equal((newer.Id, "Demo went well"), (retro.SprintId, retro.Notes))

        ' Another project is loaded: the old sprint and its items and notes are no longer shown.
        projectService.CreateProject(New SprintProject With {.Name = "Other"})
        ' After the project switch, the screen clears its sprint, its items and its notes instead
        ' of showing stale data.
        Assert.Null(review.SelectedSprint)
        Assert.Empty(review.CompletedItems)
        Assert.Equal(String.Empty, review.ReviewNotes)
    End Sub

End Class
