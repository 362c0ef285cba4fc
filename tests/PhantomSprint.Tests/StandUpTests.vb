Imports System.IO
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.ViewModels
Imports Xunit

''' <summary>
''' The stand-up screen, built as ShellViewModel builds it for "standup", over a project with two
''' active members, one inactive member and an active sprint.
''' </summary>
Public Class StandUpTests

    <Fact>
    Public Sub EachActiveMemberGetsOneEntryForTheSelectedDay()
        Dim service = NewStandUpService()
        Dim project = service.CurrentProject
        Dim sprint = service.ActiveSprint
        ' An entry for the first member already exists for today. The screen should reuse it
        ' rather than add a second one.
        Dim earlier As New StandUpEntry With {.SprintId = sprint.Id, .TeamMemberId = project.TeamMembers(0).Id, .Date = Date.Today, .Yesterday = "Wrote tests"}
        project.StandUpEntries.Add(earlier)

        Dim standUp As New StandUpViewModel(service, New FakeDialogService())
        ' Carla is inactive, so only the two active members get rows, in the project's order.
        Assert.Equal({"Ana Lima", "Bruno Costa"}, standUp.TeamEntries.Select(Function(e) e.MemberName))
        Assert.Same(earlier, standUp.TeamEntries(0).Entry)
        Assert.Equal(("Wrote tests", "Logged", "Pending"), (standUp.TeamEntries(0).Yesterday, standUp.TeamEntries(0).StatusText, standUp.TeamEntries(1).StatusText))
        ' One of the two active members has logged something, so the rate reads "1/2".
        Assert.Equal("1/2", standUp.ParticipationRate)
        ' The screen stored a new entry only for Bruno, giving two in total, both for the active
        ' sprint and today.
        Assert.Equal(2, project.StandUpEntries.Count)
        Assert.All(project.StandUpEntries, Sub(e) Assert.Equal((sprint.Id, Date.Today), (e.SprintId, e.Date)))
    End Sub

    <Fact>
    Public Sub PreviousAndNextDayShowThatDaysEntriesButNeverPastToday()
        Dim service = NewStandUpService()
        Dim standUp As New StandUpViewModel(service, New FakeDialogService())
        Dim todaysEntry = standUp.TeamEntries(0).Entry
        ' The screen opens on today, and moving to a later day is not allowed.
        Assert.False(standUp.NextDayCommand.CanExecute(Nothing))

        standUp.PreviousDayCommand.Execute(Nothing)
        Assert.Equal(Date.Today.AddDays(-1), standUp.SelectedDate)
        Assert.False(standUp.IsToday)
        ' Going back one day gives every member an entry dated yesterday.
        Assert.All(standUp.TeamEntries, Sub(e) Assert.Equal(Date.Today.AddDays(-1), e.Entry.Date))
        Assert.True(standUp.NextDayCommand.CanExecute(Nothing))

        standUp.NextDayCommand.Execute(Nothing)
        Assert.Equal("Today", standUp.DateDisplayText)
        Assert.Same(todaysEntry, standUp.TeamEntries(0).Entry)
        ' Two entries exist for yesterday and two for today. Returning to today reuses the
        ' existing entries instead of adding new ones.
        Assert.Equal(4, service.CurrentProject.StandUpEntries.Count)
    End Sub

    <Fact>
    Public Sub EditsMarkAbsentAndSaveAllGoIntoTheProject()
        Dim service = NewStandUpService()
        Dim path = TempPath(".sprint")
        Try
            Dim standUp As New StandUpViewModel(service, New FakeDialogService())
            Dim ana = standUp.TeamEntries(0)
            Dim bruno = standUp.TeamEntries(1)

            Dim announced As New List(Of String)
            ' The handler records property names so the test can check that editing Today also
            ' announces a change to StatusText.
            AddHandler ana.PropertyChanged, Sub(sender, e) announced.Add(e.PropertyName)
            ana.Today = "Review the board"
            Assert.Contains(NameOf(ana.StatusText), announced)
            bruno.MarkAbsentCommand.Execute(Nothing)
            Assert.Equal(("Review the board", True), (ana.Entry.Today, bruno.Entry.IsAbsent))
            ' An absent member counts as accounted for, so both members count and the rate is
            ' "2/2".
            Assert.Equal(("Logged", "Absent", "2/2"), (ana.StatusText, bruno.StatusText, standUp.ParticipationRate))

            service.SaveProjectAs(path)
            ' The file save first clears the unsaved flag. SaveAll then sets it again, because it
            ' writes the entries into the project without saving the file.
            standUp.SaveAllCommand.Execute(Nothing)
            Assert.True(service.HasUnsavedChanges)

            ' Marking absent a second time undoes it, and the status goes back to Pending.
            bruno.MarkAbsentCommand.Execute(Nothing)
            Assert.Equal(("Pending", False), (bruno.StatusText, bruno.Entry.IsAbsent))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub CreateImpedimentRaisesOneFromAnEntryWithBlockersOnly()
        Dim service = NewStandUpService()
        Dim standUp As New StandUpViewModel(service, New FakeDialogService())
        ' The test moves to yesterday so it can show that the impediment is dated on the selected
        ' day, not today.
        standUp.PreviousDayCommand.Execute(Nothing)
        Dim ana = standUp.TeamEntries(0)
        ana.Blockers = "Waiting for the test server"

        ' Bruno's entry has no blockers, so nothing is raised. BlockerCount still counts Ana's
        ' entry, which has a blocker.
        standUp.CreateImpedimentCommand.Execute(standUp.TeamEntries(1))
        Assert.Empty(service.CurrentProject.Impediments)
        Assert.Equal(1, standUp.BlockerCount)

        standUp.CreateImpedimentCommand.Execute(ana)
        Dim impediment = Assert.Single(service.CurrentProject.Impediments)
        Assert.Equal(("Blocker: Ana Lima", "Waiting for the test server", ImpedimentStatus.Open), (impediment.Title, impediment.Description, impediment.Status))
        ' The impediment is linked to Ana, to the active sprint and to the selected day, which is
        ' yesterday.
        Assert.Equal((ana.TeamMember.Id, service.ActiveSprint.Id, Date.Today.AddDays(-1)), (impediment.RaisedById.Value, impediment.SprintId.Value, impediment.RaisedDate))
    End Sub

    <Fact>
    Public Sub WithoutAnActiveSprintTheBoardIsEmpty()
        ' No sprint is created, so there is nothing active and no entries can be made.
        Dim project As New SprintProject With {.Name = "No sprint"}
        project.TeamMembers.Add(New TeamMember With {.FirstName = "Ana"})
        Dim standUp As New StandUpViewModel(NewProjectService(project), New FakeDialogService())

        Assert.False(standUp.HasActiveSprint)
        Assert.Empty(standUp.TeamEntries)
        Assert.Empty(project.StandUpEntries)
    End Sub

    Private Shared Function NewStandUpService() As SprintProjectService
        Dim project As New SprintProject With {.Name = "Stand-up"}
        project.TeamMembers.Add(New TeamMember With {.FirstName = "Ana", .LastName = "Lima"})
        project.TeamMembers.Add(New TeamMember With {.FirstName = "Bruno", .LastName = "Costa"})
        project.TeamMembers.Add(New TeamMember With {.FirstName = "Carla", .LastName = "Dias", .IsActive = False})
        Dim service = NewProjectService(project)
        ' The sprint runs from three days ago to ten days ahead, so today and yesterday both fall
        ' inside it.
        Dim sprint = service.CreateSprint("Sprint 1", String.Empty, Date.Today.AddDays(-3), Date.Today.AddDays(10))
        ' Starting the sprint is what makes it the service's ActiveSprint.
        service.StartSprint(sprint.Id)
        Return service
    End Function

End Class
