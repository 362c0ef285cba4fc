Imports System.IO
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Xunit

''' <summary>
''' Each test writes a project to a temporary .sprint file, loads it into a fresh service and
''' deletes the file in Finally whether its asserts pass or fail.
''' </summary>
Public Class ProjectFileTests

    <Fact>
    Public Sub SavedProjectLoadsBackWithBacklogSprintsAndTeam()
        ' Methodology, a team member, a sprint and an assigned item are all set here, so each must
        ' make the trip through the file.
        Dim project As New SprintProject With {.Name = "Round Trip", .Methodology = MethodologyTemplate.Kanban}
        Dim member As New TeamMember With {.FirstName = "Ana", .LastName = "Lima", .Role = TeamRole.Tester}
        project.TeamMembers.Add(member)
        Dim service = NewProjectService(project)
        Dim sprint = service.CreateSprint("Sprint A", "Goal", Date.Today, Date.Today.AddDays(13))
        Dim item As New BacklogItem With {.Title = "Login", .StoryPoints = 5, .AssigneeId = member.Id}
        project.Backlog.Add(item)
        service.AssignItemToSprint(item.Id, sprint.Id)
        Dim path = TempPath(".sprint")
        Try
            service.SaveProjectAs(path)
            ' Saving clears the unsaved-changes flag.
            Assert.False(service.HasUnsavedChanges)

            Dim reloaded = NewProjectService()
            reloaded.LoadProject(path)
            Dim loaded = reloaded.CurrentProject
            Assert.Equal("Round Trip", loaded.Name)
            Assert.Equal(MethodologyTemplate.Kanban, loaded.Methodology)
            Dim loadedItem = Assert.Single(loaded.Backlog)
            Assert.Equal(("Login", 5, SprintItemStatus.ToDo, sprint.Id), (loadedItem.Title, loadedItem.StoryPoints.Value, loadedItem.Status, loadedItem.SprintId.Value))
            Dim loadedSprint = Assert.Single(loaded.Sprints)
            Assert.Equal(("Sprint A", item.Id), (loadedSprint.Name, Assert.Single(loadedSprint.ItemIds)))
            Dim loadedMember = Assert.Single(loaded.TeamMembers)
            ' The loaded item's assignee Id still equals the member's Id, so links between records
            ' survive the reload by Id.
            Assert.Equal(("Ana Lima", TeamRole.Tester, member.Id), (loadedMember.FullName, loadedMember.Role, loadedItem.AssigneeId.Value))
            ' Loading a file leaves the flag clear.
            Assert.False(reloaded.HasUnsavedChanges)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub EditingALoadedProjectMarksItUnsaved()
        Dim project As New SprintProject With {.Name = "Tracked"}
        project.Backlog.Add(New BacklogItem With {.Title = "Before"})
        Dim path = TempPath(".sprint")
        Try
            ' A separate service writes the file, so the service that loads it has no changes of
            ' its own.
            NewProjectService(project).SaveProjectAs(path)
            Dim service = NewProjectService()
            service.LoadProject(path)
            Assert.False(service.HasUnsavedChanges)

            ' Changing a property of an item inside the loaded backlog, not only a property of the
            ' project itself, sets the flag.
            service.CurrentProject.Backlog(0).Title = "After"
            Assert.True(service.HasUnsavedChanges)
        Finally
            File.Delete(path)
        End Try
    End Sub

End Class
