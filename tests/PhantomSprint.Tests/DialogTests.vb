Imports System.IO
Imports System.Text.Json
Imports Phantom_Planner.Models
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.ViewModels
Imports Xunit

''' <summary>
''' The editing dialogs' jobs, run through their view models as the dialogs build and call them
''' (no window can open here).
''' </summary>
Public Class DialogTests

    ''' <summary>
    ''' A service over a project with a planned "Sprint 1" and "Sprint 2" and one unassigned item.
    ''' </summary>
    Private Shared Function ProjectWithSprints(ByRef first As Sprint, ByRef second As Sprint, ByRef item As BacklogItem) As SprintProjectService
        ' The sprints are created through the service so that they are part of its current
        ' project.
        Dim service = NewProjectService()
        first = service.CreateSprint("Sprint 1", "", Date.Today, Date.Today.AddDays(13))
        ' The second sprint begins the day after the first ends (day 14 after day 13), so the two
        ' never overlap.
        second = service.CreateSprint("Sprint 2", "", Date.Today.AddDays(14), Date.Today.AddDays(27))
        item = New BacklogItem With {.Title = "Login"}
        ' The item is added straight to the backlog with no sprint, which the error-path tests
        ' check is still so after a rejected apply.
        service.CurrentProject.Backlog.Add(item)
        Return service
    End Function

    ''' <summary>
    ''' Writes a Phantom Planner file (plain JSON of the planner's Project) with one phase, one
    ''' person and two tasks: the first in the phase and assigned to the person.
    ''' </summary>
    Private Shared Function WritePlannerFile(path As String) As Project
        ' The phase Id is what the import test later expects to find as the epic's Id.
        Dim phase As New Phase With {.Name = "Design", .EndDate = New Date(2026, 2, 27)}
        Dim person As New Person With {.FirstName = "Ana", .LastName = "Lima", .Role = "QA"}
        Dim planner As New Project With {.Name = "Website", .Tags = New List(Of String) From {"web"}}
        planner.Phases.Add(phase)
        planner.People.Add(person)
        ' The planner's own TaskStatus enum is named in full to keep it apart from the sprint
        ' enums; the test expects its InProgress to come through as SprintItemStatus.InProgress.
        planner.Tasks.Add(New TaskItem With {.Title = "Landing page", .Status = Phantom_Planner.Models.Enums.TaskStatus.InProgress,
                                             .PhaseId = phase.Id, .AssigneeIds = New List(Of Guid) From {person.Id}})
        ' This task has no phase and no assignee, so its imported item must have neither an epic
        ' nor an assignee.
        planner.Tasks.Add(New TaskItem With {.Title = "Contact form"})
        ' The file is written with System.Text.Json's default settings.
        File.WriteAllText(path, JsonSerializer.Serialize(planner))
        Return planner
    End Function

    ''' <summary>
    ''' Steps the import view model from step 1 to step 4 with Next, as the user would.
    ''' </summary>
    Private Shared Sub StepToImport(viewModel As PhantomImportViewModel)
        ' Three presses move from step 1 to step 4; CanExecute is checked before each one, so a
        ' closed gate fails the test here instead of quietly leaving the step unchanged.
        For stepNumber = 1 To 3
            Assert.True(viewModel.NextCommand.CanExecute(Nothing))
            viewModel.NextCommand.Execute(Nothing)
        Next
        Assert.Equal(4, viewModel.CurrentStep)
    End Sub

    ''' <summary>
    ''' An active "Sprint 1" holding a Done item of 5 points and two unfinished items of 3 and 2
    ''' points, with "Sprint 2" planned after it.
    ''' </summary>
    Private Shared Function ActiveSprintWithItems(ByRef closing As Sprint, ByRef following As Sprint, ByRef items As BacklogItem()) As SprintProjectService
        ' The helper always adds one unassigned item; removing it leaves only the three sprint
        ' items, plus whatever a test adds itself.
        Dim unused As BacklogItem = Nothing
        Dim service = ProjectWithSprints(closing, following, unused)
        service.CurrentProject.Backlog.Remove(unused)
        items = {New BacklogItem With {.Title = "Done", .StoryPoints = 5},
                 New BacklogItem With {.Title = "Half done", .StoryPoints = 3},
                 New BacklogItem With {.Title = "Not started", .StoryPoints = 2}}
        For Each item In items
            service.CurrentProject.Backlog.Add(item)
            ' Every item is assigned before the sprint starts, so each one joins the sprint.
            service.AssignItemToSprint(item.Id, closing.Id)
        Next
        service.StartSprint(closing.Id)
        ' Marked Done after the start, which leaves 5 points done and 3 + 2 = 5 points unfinished
        ' for the closure.
        items(0).Status = SprintItemStatus.Done
        Return service
    End Function

    ' ── One test a job ──────────────────────────────────────────────────────────

    <Fact>
    Public Sub BacklogItemEditorAppliesTitlePointsCriterionAndSubTask()
        Dim first As Sprint = Nothing, second As Sprint = Nothing, item As BacklogItem = Nothing
        Dim project = ProjectWithSprints(first, second, item).CurrentProject
        ' The view model holds its edits apart from the item until ApplyToItem, which the check
        ' before the apply confirms.
        Dim viewModel As New BacklogItemDetailViewModel(item, project)
        viewModel.Title = "Sign in"
        viewModel.SetStoryPointsCommand.Execute(5)
        viewModel.SprintId = first.Id
        viewModel.Status = SprintItemStatus.InProgress
        viewModel.AddCriterionCommand.Execute(Nothing)
        ' The criterion is added blank, then given its text and toggled to met before the apply.
        viewModel.AcceptanceCriteria(0).Description = "Rejects a wrong password"
        viewModel.ToggleCriterionCommand.Execute(viewModel.AcceptanceCriteria(0))
        viewModel.AddSubTaskCommand.Execute(Nothing)
        viewModel.SubTasks(0).Title = "Form"
        viewModel.ToggleSubTaskCommand.Execute(viewModel.SubTasks(0))
        Assert.Equal(("Login", 0), (item.Title, item.AcceptanceCriteria.Count))

        ' ApplyToItem writes every pending edit in one call.
        viewModel.ApplyToItem()

        Assert.Equal(("Sign in", 5, first.Id, SprintItemStatus.InProgress), (item.Title, item.StoryPoints.Value, item.SprintId.Value, item.Status))
        ' Besides setting the item's SprintId, applying puts the item's Id in that sprint's
        ' ItemIds.
        Assert.Equal(item.Id, Assert.Single(first.ItemIds))
        ' Moving the item to In Progress stamps StartedDate.
        Assert.True(item.StartedDate.HasValue)
        Dim criterion = Assert.Single(item.AcceptanceCriteria)
        Assert.Equal(("Rejects a wrong password", True), (criterion.Description, criterion.IsMet))
        Dim subTask = Assert.Single(item.SubTasks)
        Assert.Equal(("Form", True), (subTask.Title, subTask.IsCompleted))

        ' A whitespace-only title is rejected, and the description changed alongside it is not
        ' written either, so a failed apply leaves nothing half done.
        Dim blank As New BacklogItemDetailViewModel(item, project) With {.Title = "  ", .Description = "changed"}
        Assert.Throws(Of ArgumentException)(AddressOf blank.ApplyToItem)
        Assert.Equal(("Sign in", String.Empty), (item.Title, item.Description))
    End Sub

    <Fact>
    Public Sub SprintEditorAppliesEditsAndRejectsAnEndBeforeTheStart()
        Dim service = NewProjectService()
        Dim sprint = service.CreateSprint("Sprint 1", "", New Date(2026, 3, 2), New Date(2026, 3, 13))
        Dim viewModel As New SprintDetailViewModel(sprint, service.CurrentProject) With {
            .Name = "Checkout", .Goal = "Pay by card", .StartDate = New Date(2026, 3, 9), .EndDate = New Date(2026, 3, 20), .PlannedCapacity = 120}
        ' The sprint keeps its old values until ApplyToSprint.
        Assert.Equal("Sprint 1", sprint.Name)

        viewModel.ApplyToSprint()

        Assert.Equal(("Checkout", "Pay by card", New Date(2026, 3, 9), New Date(2026, 3, 20), 120.0),
                     (sprint.Name, sprint.Goal, sprint.StartDate, sprint.EndDate, sprint.PlannedCapacity))

        ' Only the end is set, and it falls before the start already applied above, so the apply
        ' must fail.
        Dim backwards As New SprintDetailViewModel(sprint, service.CurrentProject) With {.Name = "Changed", .EndDate = New Date(2026, 3, 8)}
        Assert.Throws(Of ArgumentException)(AddressOf backwards.ApplyToSprint)
        ' Neither the new name nor the bad end date reaches the sprint.
        Assert.Equal(("Checkout", New Date(2026, 3, 20)), (sprint.Name, sprint.EndDate))
    End Sub

    <Fact>
    Public Sub TeamMemberEditorAppliesEdits()
        Dim member As New TeamMember With {.FirstName = "Ana", .LastName = "Lima"}
        Dim viewModel As New TeamMemberDetailViewModel(member, Nothing) With {
            .FirstName = "Bea", .LastName = "Sousa", .Role = TeamRole.ScrumMaster, .Email = "bea@example.com",
            .IsActive = False, .DefaultCapacityHours = 24, .Notes = "Part time"}
        ' FullName joins first and last names with a space.
        Assert.Equal("Ana Lima", member.FullName)

        viewModel.ApplyToMember()

        Assert.Equal(("Bea Sousa", TeamRole.ScrumMaster, "bea@example.com", False, 24.0, "Part time"),
                     (member.FullName, member.Role, member.Email, member.IsActive, member.DefaultCapacityHours, member.Notes))
    End Sub

    <Fact>
    Public Sub WizardBuildsTheProjectFromItsSteps()
        ' The wizard's steps are taken in order: methodology, then name, then team, then a fourth
        ' step, then the Definition of Done on step 5.
        Dim wizard As New NewSprintProjectWizardViewModel()
        wizard.SelectedMethodology = MethodologyTemplate.Kanban
        wizard.NextCommand.Execute(Nothing)
        wizard.ProjectName = "Shop"
        wizard.NextCommand.Execute(Nothing)
        wizard.NewMemberFirstName = "Ana"
        wizard.NewMemberLastName = "Lima"
        wizard.NewMemberRole = TeamRole.Tester
        wizard.NewMemberCapacity = 30
        ' The member is added from the New-member fields set just above.
        wizard.AddTeamMemberCommand.Execute(Nothing)
        wizard.NextCommand.Execute(Nothing)
        wizard.NextCommand.Execute(Nothing)
        Assert.True(wizard.IsStep5)
        ' The added criterion goes last with its default text; a count of 5 means the list held
        ' four before it.
        wizard.AddDodItemCommand.Execute(Nothing)

        Dim project = wizard.BuildProject()

        Assert.Equal(("Shop", MethodologyTemplate.Kanban), (project.Name, project.Methodology))
        Dim member = Assert.Single(project.TeamMembers)
        Assert.Equal(("Ana Lima", TeamRole.Tester, 30.0), (member.FullName, member.Role, member.DefaultCapacityHours))
        Assert.Equal("New criteria", project.DefinitionOfDone.Last())
        Assert.Equal(5, project.DefinitionOfDone.Count)
        ' Kanban columns differ from the Scrum set that the board tests use.
        Assert.Equal({"Backlog", "Ready", "In Progress", "Testing", "Done"}, project.BoardColumns.Select(Function(c) c.Name))
    End Sub

    <Fact>
    Public Sub ImportStepsAddBacklogItemsMembersAndEpics()
        ' A temp path is used so that Finally can delete the file whatever happens.
        Dim path = TempPath(".phantom")
        Try
            Dim planner = WritePlannerFile(path)
            ' As SprintDialogService.ShowPhantomImport: a service over the project the start
            ' screen made, handed to the view model.
            Dim project As New SprintProject With {.Name = "Imported Project"}
            ' The import writes into this same project object, which the assertions below read
            ' directly.
            Dim viewModel As New PhantomImportViewModel(NewProjectService(project))
            viewModel.PhantomFilePath = path
            ' The counts are filled in as soon as the path is set, before any step is taken.
            Assert.Equal(("Website", 2, 1, 1), (viewModel.PhantomProjectName, viewModel.TaskCount, viewModel.PeopleCount, viewModel.PhaseCount))
            StepToImport(viewModel)
            ' A fresh project has nothing to clash with, so both tasks count as new.
            Assert.Contains("Tasks: 2 new, 0 duplicates", viewModel.ImportSummary)
            Assert.Empty(viewModel.DuplicateWarnings)

            Assert.True(viewModel.ImportCommand.CanExecute(Nothing))
            ' Import is run only at step 4, where CanExecute was just confirmed.
            viewModel.ImportCommand.Execute(Nothing)

            Assert.False(viewModel.WasCancelled)
            Dim epic = Assert.Single(project.Epics)
            ' The epic keeps the phase's Id, which lets the tasks' phase links carry over as epic
            ' links.
            Assert.Equal((planner.Phases(0).Id, "Design"), (epic.Id, epic.Name))
            Dim member = Assert.Single(project.TeamMembers)
            ' The person's role is written into Notes with a prefix.
            Assert.Equal(("Ana Lima", "Imported role: QA"), (member.FullName, member.Notes))
            Assert.Equal({"Landing page", "Contact form"}, project.Backlog.Select(Function(b) b.Title))
            Dim landing = project.Backlog(0)
            ' The imported item's epic and assignee come from the task's phase and first assignee.
            Assert.Equal((SprintItemStatus.InProgress, epic.Id, member.Id), (landing.Status, landing.EpicId.Value, landing.AssigneeId.Value))
            Assert.Equal((False, False), (project.Backlog(1).EpicId.HasValue, project.Backlog(1).AssigneeId.HasValue))
            ' Project tags are copied over from the planner file.
            Assert.Equal("web", Assert.Single(project.Tags))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ClosureResultRollsOneItemOverAndReturnsOneToTheBacklog()
        Dim closing As Sprint = Nothing, following As Sprint = Nothing, items As BacklogItem() = Nothing
        Dim service = ActiveSprintWithItems(closing, following, items)
        Dim viewModel As New SprintClosureViewModel(closing, service.CurrentProject)
        ' Only the Done item counts as completed; its 5 points are the completed total.
        Assert.Equal(items(0), Assert.Single(viewModel.CompletedItems))
        Assert.Equal(5, viewModel.CompletedPointsCount)
        Assert.Equal({items(1), items(2)}, viewModel.IncompleteItems.Select(Function(r) r.BacklogItem))
        ' Row 0 keeps its default action, which the assertions show rolls it over to the next
        ' planned sprint; row 1 is sent back to the backlog.
        viewModel.IncompleteItems(1).SelectedAction = ClosureAction.ReturnToBacklog

        service.CompleteSprint(closing.Id, viewModel.BuildClosureResult())

        ' The completed points are the Done item's 5.
        Assert.Equal((SprintStatus.Completed, 5), (closing.Status, closing.CompletedPoints))
        ' Closing leaves only the completed item's Id in the sprint's list.
        Assert.Equal(items(0).Id, Assert.Single(closing.ItemIds))
        ' A rolled-over item moves to the following sprint, counts one rollover, records the
        ' sprint it came from and starts again in To Do.
        Assert.Equal((following.Id, 1, closing.Id, SprintItemStatus.ToDo),
                     (items(1).SprintId.Value, items(1).RolloverCount, items(1).OriginalSprintId.Value, items(1).Status))
        Assert.Equal(items(1).Id, Assert.Single(following.ItemIds))
        ' A returned item loses its sprint, goes back to Backlog status and keeps a rollover count
        ' of 0.
        Assert.Equal((False, SprintItemStatus.Backlog, 0), (items(2).SprintId.HasValue, items(2).Status, items(2).RolloverCount))
        Assert.Contains(items(2), service.CurrentProject.Backlog)
    End Sub

    ' ── Rules and error paths those jobs rest on ─────────────────────────────────

    <Fact>
    Public Sub ApplyToItemRejectsBadValuesAndLeavesTheItemAsItWas()
        Dim first As Sprint = Nothing, second As Sprint = Nothing, item As BacklogItem = Nothing
        Dim service = ProjectWithSprints(first, second, item)
        ' A completed sprint is not a valid target for a new assignment.
        second.Status = SprintStatus.Completed
        ' Each edit is bad on its own: a negative number, a sprint Id that matches no sprint, or a
        ' closed sprint.
        Dim edits As New List(Of Action(Of BacklogItemDetailViewModel)) From {
            Sub(vm) vm.StoryPoints = -1,
            Sub(vm) vm.EstimatedHours = -1,
            Sub(vm) vm.ActualHours = -1,
            Sub(vm) vm.SprintId = Guid.NewGuid(),
            Sub(vm) vm.SprintId = second.Id
        }
        For Each edit In edits
            ' The title is changed as well, so any partial write would show up in the title check.
            Dim viewModel As New BacklogItemDetailViewModel(item, service.CurrentProject) With {.Title = "Changed"}
            edit(viewModel)
            Assert.Throws(Of ArgumentException)(AddressOf viewModel.ApplyToItem)
            ' After each failure the title is unchanged and the item still has no sprint.
            Assert.Equal(("Login", False), (item.Title, item.SprintId.HasValue))
            ' A rejected move must not leave the item's Id in the target sprint's list.
            Assert.Empty(second.ItemIds)
        Next
    End Sub

    <Fact>
    Public Sub ApplyToItemMovesTheItemBetweenSprintListsAndStampsCompletion()
        Dim first As Sprint = Nothing, second As Sprint = Nothing, item As BacklogItem = Nothing
        Dim service = ProjectWithSprints(first, second, item)
        ' The item begins in the first sprint, so the move below has to take it out of that list.
        service.AssignItemToSprint(item.Id, first.Id)

        ' The item moves sprint and goes to Done in one apply.
        Dim toSecond As New BacklogItemDetailViewModel(item, service.CurrentProject) With {.SprintId = second.Id, .Status = SprintItemStatus.Done}
        toSecond.ApplyToItem()
        Assert.Empty(first.ItemIds)
        Assert.Equal(item.Id, Assert.Single(second.ItemIds))
        Assert.True(item.CompletedDate.HasValue)

        ' An item already in a sprint that has since closed saves without moving.
        second.Status = SprintStatus.Completed
        ' Keeping the same SprintId is accepted even though that sprint is now closed, unlike
        ' choosing a closed sprint afresh.
        Dim unchanged As New BacklogItemDetailViewModel(item, service.CurrentProject) With {.Title = "Renamed"}
        unchanged.ApplyToItem()
        Assert.Equal(("Renamed", second.Id), (item.Title, item.SprintId.Value))

        ' Clearing the sprint takes the Id off the sprint's list; leaving Done clears
        ' CompletedDate.
        Dim cleared As New BacklogItemDetailViewModel(item, service.CurrentProject) With {.SprintId = Nothing, .Status = SprintItemStatus.ToDo}
        cleared.ApplyToItem()
        Assert.Empty(second.ItemIds)
        Assert.Equal((False, False), (item.SprintId.HasValue, item.CompletedDate.HasValue))
    End Sub

    <Fact>
    Public Sub SprintEditorRejectsABlankNameAndNegativeCapacity()
        ' A bare project with no sprints is enough for these checks.
        Dim sprint As New Sprint With {.Name = "Sprint 1", .StartDate = Date.Today, .EndDate = Date.Today}
        Dim project As New SprintProject()
        Dim blank As New SprintDetailViewModel(sprint, project) With {.Name = " "}
        Assert.Throws(Of ArgumentException)(AddressOf blank.ApplyToSprint)
        Dim negative As New SprintDetailViewModel(sprint, project) With {.Name = "Changed", .PlannedCapacity = -1}
        Assert.Throws(Of ArgumentException)(AddressOf negative.ApplyToSprint)
        ' The capacity stays at its default of 0 after both failures.
        Assert.Equal(("Sprint 1", 0.0), (sprint.Name, sprint.PlannedCapacity))
    End Sub

    <Fact>
    Public Sub WizardGatesItsStepsAndFillsDefaults()
        Dim wizard As New NewSprintProjectWizardViewModel()
        ' Back is closed on step 1, and adding a member is closed before any member field is
        ' filled in.
        Assert.False(wizard.BackCommand.CanExecute(Nothing))
        Assert.False(wizard.AddTeamMemberCommand.CanExecute(Nothing))
        ' Four presses reach step 5 with no project name typed, so Next does not wait for a name.
        For stepNumber = 1 To 4
            wizard.NextCommand.Execute(Nothing)
        Next
        Assert.True(wizard.IsLastStep)
        ' Next is closed on the last step.
        Assert.False(wizard.NextCommand.CanExecute(Nothing))
        wizard.BackCommand.Execute(Nothing)
        Assert.True(wizard.IsStep4)

        ' The methodology is changed after step 1 has been passed, and BuildProject still uses
        ' this final choice.
        wizard.SelectedMethodology = MethodologyTemplate.ExtremeProgramming
        ' Criteria are removed by their text.
        wizard.RemoveDodItemCommand.Execute("Code reviewed")
        Dim project = wizard.BuildProject()
        ' With no name typed, the project gets this default name.
        Assert.Equal("New Sprint Project", project.Name)
        Assert.True(project.Settings.EnablePairProgramming)
        Assert.Equal("Pairing", project.BoardColumns(1).Name)
        ' The removed criterion stays out of the built project.
        Assert.DoesNotContain("Code reviewed", project.DefinitionOfDone)
    End Sub

    <Fact>
    Public Sub ImportStepsStayClosedWithoutAFileOrAChoice()
        Dim path = TempPath(".phantom")
        Try
            Dim viewModel As New PhantomImportViewModel(NewProjectService())
            ' Next is closed while no file is chosen.
            Assert.False(viewModel.NextCommand.CanExecute(Nothing))
            File.WriteAllText(path, "not json")
            viewModel.PhantomFilePath = path
            ' A file that is not JSON shows this text in place of a project name and keeps Next
            ' closed.
            Assert.Equal("Error loading file", viewModel.PhantomProjectName)
            Assert.False(viewModel.NextCommand.CanExecute(Nothing))

            File.Delete(path)
            WritePlannerFile(path)
            ' The path is cleared and set again on the rewritten file, after which Next moves the
            ' wizard on.
            viewModel.PhantomFilePath = String.Empty
            viewModel.PhantomFilePath = path
            viewModel.NextCommand.Execute(Nothing)
            ' Import is still closed one step in.
            Assert.False(viewModel.ImportCommand.CanExecute(Nothing))
            viewModel.ImportTasks = False
            viewModel.ImportPeople = False
            viewModel.ImportPhases = False
            ' With all three kinds of data switched off there is nothing to import, so Next
            ' closes.
            Assert.False(viewModel.NextCommand.CanExecute(Nothing))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub SecondImportOfTheSameFileWarnsAndAddsNothing()
        Dim path = TempPath(".phantom")
        Try
            WritePlannerFile(path)
            Dim project As New SprintProject With {.Name = "Imported Project"}
            Dim service = NewProjectService(project)
            ' Both view models share one service, so the second one sees what the first one
            ' imported.
            Dim firstImport As New PhantomImportViewModel(service) With {.PhantomFilePath = path}
            StepToImport(firstImport)
            firstImport.ImportCommand.Execute(Nothing)
            ' A second run of the same view model adds nothing either.
            firstImport.ImportCommand.Execute(Nothing)

            Dim secondImport As New PhantomImportViewModel(service) With {.PhantomFilePath = path}
            StepToImport(secondImport)
            ' Against the already imported project the second run warns twice and finds both tasks
            ' to be duplicates.
            Assert.Equal(2, secondImport.DuplicateWarnings.Count)
            Assert.Contains("Tasks: 0 new, 2 duplicates", secondImport.ImportSummary)
            secondImport.ImportCommand.Execute(Nothing)

            ' After three import runs there is still one of each imported thing: 2 items, 1
            ' member, 1 epic and 1 tag.
            Assert.Equal((2, 1, 1, 1), (project.Backlog.Count, project.TeamMembers.Count, project.Epics.Count, project.Tags.Count))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub CompleteSprintRejectsABadManifestWithoutEdits()
        Dim closing As Sprint = Nothing, following As Sprint = Nothing, items As BacklogItem() = Nothing
        Dim service = ActiveSprintWithItems(closing, following, items)
        ' Not in the closing sprint, so listing it in a closure result must be refused.
        Dim elsewhere As New BacklogItem With {.Title = "Elsewhere"}
        service.CurrentProject.Backlog.Add(elsewhere)
        ' Each result is bad in one way: the same item in two lists, an item already Done marked
        ' done again, or an item from outside the sprint.
        Dim manifests = {
            New SprintClosureResult With {.Confirmed = True, .RolloverItemIds = {items(1).Id}.ToList(), .CancelItemIds = {items(1).Id}.ToList()},
            New SprintClosureResult With {.Confirmed = True, .MarkDoneItemIds = {items(0).Id}.ToList()},
            New SprintClosureResult With {.Confirmed = True, .ReturnToBacklogItemIds = {elsewhere.Id}.ToList()}
        }
        For Each manifest In manifests
            Assert.Throws(Of ArgumentException)(Sub() service.CompleteSprint(closing.Id, manifest))
            ' Every refusal leaves the sprint active, with its 3 Ids and 3 items still pointing at
            ' it, so nothing is partly applied.
            Assert.Equal((SprintStatus.Active, 3, 3), (closing.Status, closing.ItemIds.Count, service.CurrentProject.Backlog.Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = closing.Id).Count()))
        Next

        ' An unconfirmed result changes nothing: the sprint stays active and the backlog keeps all
        ' 4 items, cancelled one included.
        service.CompleteSprint(closing.Id, New SprintClosureResult With {.Confirmed = False, .CancelItemIds = {items(1).Id}.ToList()})
        Assert.Equal((SprintStatus.Active, 4), (closing.Status, service.CurrentProject.Backlog.Count))
        ' Closing a sprint that is only planned throws InvalidOperationException, not the
        ' ArgumentException given for a bad result.
        Assert.Throws(Of InvalidOperationException)(Sub() service.CompleteSprint(following.Id, New SprintClosureResult With {.Confirmed = True}))
    End Sub

    <Fact>
    Public Sub ClosureResultListsEachRowUnderItsChosenAction()
        Dim closing As Sprint = Nothing, following As Sprint = Nothing, items As BacklogItem() = Nothing
        Dim service = ActiveSprintWithItems(closing, following, items)
        Dim viewModel As New SprintClosureViewModel(closing, service.CurrentProject)
        ' Incomplete rows follow the item order, so row 0 is items(1) and row 1 is items(2).
        viewModel.IncompleteItems(0).SelectedAction = ClosureAction.MarkDone
        viewModel.IncompleteItems(1).SelectedAction = ClosureAction.Cancel
        viewModel.OpenRetrospective = True

        Dim result = viewModel.BuildClosureResult()

        Assert.Equal({items(1).Id}, result.MarkDoneItemIds)
        Assert.Equal({items(2).Id}, result.CancelItemIds)
        ' With every row given another action, neither the rollover list nor the return list gets
        ' an Id.
        Assert.Empty(result.RolloverItemIds.Concat(result.ReturnToBacklogItemIds))
        ' The confirmed flag and the retrospective choice both pass into the result.
        Assert.True(result.Confirmed AndAlso result.OpenRetrospective)
    End Sub

End Class
