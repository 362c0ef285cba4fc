Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.ViewModels
Imports Xunit

''' <summary>
''' The team screen, built as ShellViewModel builds it for "team".
''' </summary>
Public Class TeamTests

    <Fact>
    Public Sub AddMemberKeepsTheMemberTheEditorFilledAndDropsACancelledOne()
        Dim service = NewProjectService()
        Dim dialogs As New FakeDialogService()
        ' The fake editor fills in the new member's names and accepts, as a user would.
        dialogs.Edit = Function(target)
                           Dim member = DirectCast(target, TeamMember)
                           member.FirstName = "Ana"
                           member.LastName = "Lima"
                           Return True
                       End Function
        Dim team As New TeamListViewModel(service, dialogs)

        team.AddMemberCommand.Execute(Nothing)
        Dim added = Assert.Single(service.CurrentProject.TeamMembers)
        ' The role (Developer) and the 40 hours come from the new member's own defaults, since the
        ' editor sets only the names.
        Assert.Equal(("Ana Lima", TeamRole.Developer, 40.0), (added.FullName, added.Role, added.DefaultCapacityHours))
        Assert.Same(added, Assert.Single(team.FilteredMembers).Member)
        ' The capacity total is the one member's 40 hours.
        Assert.Equal(40.0, team.TeamCapacityTotal)

        ' A cancelled editor returns False, and the member it was given is not added to the
        ' project.
        dialogs.Edit = Function(target) False
        team.AddMemberCommand.Execute(Nothing)
        Assert.Single(service.CurrentProject.TeamMembers)
    End Sub

    <Fact>
    Public Sub EditMemberRebuildsTheRowsInNameOrder()
        Dim project As New SprintProject With {.Name = "Team"}
        Dim ana As New TeamMember With {.FirstName = "Ana", .LastName = "Lima"}
        Dim bruno As New TeamMember With {.FirstName = "Bruno", .LastName = "Costa"}
        project.TeamMembers.Add(ana)
        project.TeamMembers.Add(bruno)
        Dim dialogs As New FakeDialogService()
        ' Renaming Ana's first name to Zoe moves her row from first place to last.
        dialogs.Edit = Function(target)
                           DirectCast(target, TeamMember).FirstName = "Zoe"
                           Return True
                       End Function
        Dim team As New TeamListViewModel(NewProjectService(project), dialogs)
        ' The rows start as Ana Lima, then Bruno Costa. Sorting by last name would have put Costa
        ' first, so rows are not sorted by last name.
        Assert.Equal({ana, bruno}, team.FilteredMembers.Select(Function(r) r.Member))

        team.EditMemberCommand.Execute(team.FilteredMembers(0))
        Assert.Equal("Zoe Lima", ana.FullName)
        ' After the edit the rows are rebuilt, and "Zoe Lima" now sorts after "Bruno Costa".
        Assert.Equal({bruno, ana}, team.FilteredMembers.Select(Function(r) r.Member))
    End Sub

    <Fact>
    Public Sub EditorOfAMemberShowsTheItemsAssignedToThem()
        Dim project As New SprintProject With {.Name = "Team"}
        Dim ana As New TeamMember With {.FirstName = "Ana"}
        project.TeamMembers.Add(ana)
        Dim item As New BacklogItem With {.Title = "Login", .AssigneeId = ana.Id}
        project.Backlog.Add(item)
        Dim dialogs As New FakeDialogService()
        Dim team As New TeamListViewModel(NewProjectService(project), dialogs)

        team.EditMemberCommand.Execute(team.FilteredMembers(0))

        ' The fake builds the editor's view model the way the dialog would. It lists the one
        ' backlog item assigned to Ana.
        Assert.Same(item, Assert.Single(dialogs.MemberEditor.AssignedItems))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSelectedMemberOnlyAfterConfirmation()
        Dim project As New SprintProject With {.Name = "Team"}
        project.TeamMembers.Add(New TeamMember With {.FirstName = "Ana", .DefaultCapacityHours = 30})
        ' Confirm starts as False, so the first delete is refused.
        Dim dialogs As New FakeDialogService With {.Confirm = False}
        Dim team As New TeamListViewModel(NewProjectService(project), dialogs)
        team.SelectedMember = team.FilteredMembers(0)

        team.DeleteMemberCommand.Execute(Nothing)
        Assert.Single(project.TeamMembers)

        dialogs.Confirm = True
        team.DeleteMemberCommand.Execute(Nothing)
        Assert.Empty(project.TeamMembers)
        Assert.Empty(team.FilteredMembers)
        ' With the only member gone, the capacity total and the active count both drop to zero.
        Assert.Equal((0.0, 0), (team.TeamCapacityTotal, team.ActiveMemberCount))
    End Sub

    <Fact>
    Public Sub InactiveMembersShowOnlyWhenFilterActiveOnlyIsOff()
        Dim project As New SprintProject With {.Name = "Team"}
        Dim active As New TeamMember With {.FirstName = "Ana", .DefaultCapacityHours = 40}
        ' The inactive member has 40 hours too, but the total stays 40 because only active members
        ' count.
        Dim inactive As New TeamMember With {.FirstName = "Bruno", .IsActive = False, .DefaultCapacityHours = 40}
        project.TeamMembers.Add(active)
        project.TeamMembers.Add(inactive)
        Dim team As New TeamListViewModel(NewProjectService(project), New FakeDialogService())
        Assert.Equal({active}, team.FilteredMembers.Select(Function(r) r.Member))
        Assert.Equal(40.0, team.TeamCapacityTotal)

        team.FilterActiveOnly = False
        Assert.Equal({active, inactive}, team.FilteredMembers.Select(Function(r) r.Member))
        ' Clearing the filters turns FilterActiveOnly back on, and the inactive member is hidden
        ' again.
        team.ClearFiltersCommand.Execute(Nothing)
        Assert.True(team.FilterActiveOnly)
        Assert.Equal({active}, team.FilteredMembers.Select(Function(r) r.Member))
    End Sub

    <Fact>
    Public Sub RowsCountPointsOfAllAssignedItemsButHoursAndItemsOnlyOfOpenOnes()
        Dim project As New SprintProject With {.Name = "Workload"}
        Dim member As New TeamMember With {.FirstName = "Ana"}
        project.TeamMembers.Add(member)
        ' This Done item adds its 3 points to the total. Its 4 hours and its item count are not
        ' included, because it is finished.
        project.Backlog.Add(New BacklogItem With {.AssigneeId = member.Id, .StoryPoints = 3, .EstimatedHours = 4, .Status = SprintItemStatus.Done})
        project.Backlog.Add(New BacklogItem With {.AssigneeId = member.Id, .StoryPoints = 5, .EstimatedHours = 6})
        ' This 8-point item has no assignee, so it counts toward no member.
        project.Backlog.Add(New BacklogItem With {.StoryPoints = 8})
        Dim row = Assert.Single(New TeamListViewModel(NewProjectService(project), New FakeDialogService()).FilteredMembers)

        ' Points are 3 + 5 = 8 across both assigned items. The item count is 1 and the hours are
        ' 6.0, both from the open item alone.
        Assert.Equal((8, 1, 6.0), (row.TotalAssignedPoints, row.ActiveItemCount, row.PendingHours))
    End Sub

End Class
