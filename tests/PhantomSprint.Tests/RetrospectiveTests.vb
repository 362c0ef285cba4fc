Imports System.IO
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.ViewModels
Imports Xunit

''' <summary>
''' Both tests build the screen over an in-memory project from NewProjectService. The third
''' constructor argument is either Nothing, which lets the screen choose the sprint itself, or a
''' sprint Id, which the reload step uses to select the sprint it saved.
''' </summary>
Public Class RetrospectiveTests

    <Fact>
    Public Sub SavedRetrospectiveIsReadBackForTheSameSprint()
        Dim project As New SprintProject With {.Name = "Retro"}
        ' The sprint starts 14 days ago and ends 13 days after that, yesterday, so it is the only
        ' completed sprint the screen can choose.
        Dim sprint = CompletedSprint(1, -14)
        project.Sprints.Add(sprint)
        Dim service = NewProjectService(project)
        Dim path = TempPath(".sprint")
        Try
            ' Saving once here gives the service a file path, so the plain SaveProject call
            ' further down writes to the same file that the reload reads.
            service.SaveProjectAs(path)
            Dim retro As New RetrospectiveViewModel(service, New FakeDialogService(), Nothing)
            Assert.Same(sprint, retro.SelectedSprint)
            retro.NewWentWellText = "Pairing"
            retro.AddWentWellCommand.Execute(Nothing)
            retro.NewToImproveText = "Flaky build"
            retro.AddToImproveCommand.Execute(Nothing)
            retro.NewActionItemText = "Fix the build"
            retro.AddActionItemCommand.Execute(Nothing)
            ' The same item is voted on twice, and the reload expects 2 votes. Each Execute
            ' therefore adds one vote rather than toggling the vote.
            retro.VoteOnItemCommand.Execute(retro.WentWellItems(0))
            retro.VoteOnItemCommand.Execute(retro.WentWellItems(0))
            ' One toggle marks the action completed. The reload checks it is still both actionable
            ' and completed.
            retro.ToggleActionCompleteCommand.Execute(retro.ActionItems(0))
            retro.TeamMood = 4
            retro.ReviewNotes = "Good sprint"
            retro.SaveRetrospectiveCommand.Execute(Nothing)
            ' The entry box is empty after the add and the save, so a second save cannot add the
            ' same text again.
            Assert.Equal(String.Empty, retro.NewActionItemText)
            ' The retrospective is written into the project in memory and marks it unsaved. The
            ' file on disk changes only with SaveProject on the next line.
            Assert.True(service.HasUnsavedChanges)
            service.SaveProject()

            ' Another project is loaded: the old sprint is dropped, so a save writes nothing into it.
            service.CreateProject(New SprintProject With {.Name = "Other"})
            ' The service now holds the "Other" project. Saving must neither write into the
            ' dropped sprint nor create a retrospective in the new project.
            retro.SaveRetrospectiveCommand.Execute(Nothing)
            Assert.Null(retro.SelectedSprint)
            Assert.Empty(service.CurrentProject.Retrospectives)

            ' A fresh service reads the file back, so the in-memory "Other" project plays no part
            ' in what follows.
            Dim reloaded = NewProjectService()
            reloaded.LoadProject(path)
            Dim again As New RetrospectiveViewModel(reloaded, New FakeDialogService(), sprint.Id)
            Assert.Equal(("Pairing", 2), (again.WentWellItems.Single().Text, again.WentWellItems.Single().Votes))
            Assert.Equal("Flaky build", again.ToImproveItems.Single().Text)
            Dim action = again.ActionItems.Single()
            Assert.Equal(("Fix the build", True, True), (action.Text, action.IsActionable, action.IsCompleted))
            Assert.Equal((4, "Good sprint"), (again.TeamMood, again.ReviewNotes))
        Finally
            ' The temporary file is removed even when an assertion fails.
            File.Delete(path)
        End Try
    End Sub

    ''' <summary>
    ''' The saved lists are copies, so moving the screen to another sprint (which clears its own
    ''' lists) leaves them whole; that later sprint is shown the earlier one's open actions only.
    ''' </summary>
    <Fact>
    Public Sub SwitchingSprintKeepsTheSavedRetrospectiveAndCarriesOpenActionsForward()
        Dim project As New SprintProject With {.Name = "Retro"}
        Dim first = CompletedSprint(1, -28)
        Dim second = CompletedSprint(2, -14)
        project.Sprints.Add(first)
        project.Sprints.Add(second)
        ' The first sprint ends 15 days ago and the second ends yesterday. With no Id given, the
        ' screen picks the one that ended last.
        Dim retro As New RetrospectiveViewModel(NewProjectService(project), New FakeDialogService(), Nothing)
        Assert.Same(second, retro.SelectedSprint)

        retro.SelectedSprint = first
        retro.NewActionItemText = "Open action"
        retro.AddActionItemCommand.Execute(Nothing)
        retro.NewActionItemText = "Finished action"
        retro.AddActionItemCommand.Execute(Nothing)
        ' Item 1 is "Finished action", so only "Open action" stays open when the screen moves to
        ' the next sprint.
        retro.ToggleActionCompleteCommand.Execute(retro.ActionItems(1))
        retro.NewWentWellText = "   "
        ' Text made only of spaces counts as empty. The command reports that it cannot run, and
        ' running it anyway adds no item.
        Assert.False(retro.AddWentWellCommand.CanExecute(Nothing))
        retro.AddWentWellCommand.Execute(Nothing)
        Assert.Empty(retro.WentWellItems)
        retro.SaveRetrospectiveCommand.Execute(Nothing)

        retro.SelectedSprint = second
        ' The project's saved record for the first sprint still has both actions, even though the
        ' screen has cleared its own lists.
        Assert.Equal(2, project.Retrospectives.Single(Function(r) r.SprintId = first.Id).ActionItems.Count)
        ' Only the earlier sprint's uncompleted action is carried forward. The completed one is
        ' left behind.
        Assert.Equal("Open action", Assert.Single(retro.PreviousRetroActions).Text)
        Assert.Empty(retro.ActionItems)
    End Sub

    ''' <summary>
    ''' A completed two-week sprint starting the given number of days from today.
    ''' </summary>
    Private Shared Function CompletedSprint(number As Integer, startOffsetDays As Integer) As Sprint
        ' The end date is 13 days after the start, so the sprint spans 14 calendar days. For
        ' example, an offset of -14 runs from 14 days ago to yesterday.
        Return New Sprint With {.Name = $"Sprint {number}", .SprintNumber = number, .Status = SprintStatus.Completed,
            .StartDate = Date.Today.AddDays(startOffsetDays), .EndDate = Date.Today.AddDays(startOffsetDays + 13)}
    End Function

End Class
