Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.ViewModels
Imports Xunit

''' <summary>
''' Each test builds project data in memory, hands a SprintProjectService to VelocityViewModel or
''' DashboardViewModel with a real MetricsService, and checks the figures those view models expose.
''' </summary>
Public Class VelocityTests

    <Fact>
    Public Sub VelocityScreenShowsBothCompletedSprints()
        Dim service = ServiceWithTwoCompletedSprints()
        Dim second = service.CurrentProject.Sprints(1)
        ' Only the second sprint gets a retrospective, so its mood shows as "4" and the mood cell
        ' for sprint 1 stays empty.
        service.CurrentProject.Retrospectives.Add(New SprintRetrospective With {.SprintId = second.Id, .TeamMood = 4})

        Dim velocity As New VelocityViewModel(service, New MetricsService())

        ' Velocity is completed points per sprint: 5 for sprint 1, whose search item rolled over,
        ' and 11 for sprint 2.
        Assert.Equal({5.0, 11.0}, velocity.VelocityChartData.Select(Function(point) point.Y))
        ' Each point of the average line is the mean so far: 5, then (5 + 11) / 2 = 8.
        Assert.Equal({5.0, 8.0}, velocity.AverageVelocityLine.Select(Function(point) point.Y))
        Assert.Equal({8.0, 11.0}, velocity.CommitmentComparisonCommitted.Select(Function(point) point.Y))
        Assert.Equal(8.0, velocity.AverageVelocity)
        ' Predictability averages completed over committed: (5/8 + 11/11) / 2 = 0.8125, compared
        ' to six decimal places.
        Assert.Equal(0.8125, velocity.PredictabilityScore, 6)
        ' With only two sprints there are no halves to compare, so the trend is N/A.
        Assert.Equal("N/A", velocity.VelocityTrend)
        ' Sprint 1 shows one rollover, the search item, and sprint 2 none.
        Assert.Equal({("Sprint 1", 8, 5, 1, ""), ("Sprint 2", 11, 11, 0, "4")},
                     velocity.SprintComparisonTable.Select(Function(row) (row.SprintName, row.Committed, row.Velocity, row.RolloverCount, row.TeamMood)))
    End Sub

    ''' <summary>
    ''' Sprints are taken in end-date order whatever their order in the project; with three or
    ''' more the later half is compared with the earlier, and a sprint with nothing committed is
    ''' left out of the predictability.
    ''' </summary>
    <Fact>
    Public Sub TrendComparesTheHalvesAndPredictabilitySkipsZeroCommitments()
        Dim project As New SprintProject With {.Name = "Trend"}
        ' The sprints are added out of date order; by end date A comes first, B second and C last.
        project.Sprints.Add(New Sprint With {.Name = "C", .Status = SprintStatus.Completed, .EndDate = Date.Today.AddDays(-1), .CommittedPoints = 20, .CompletedPoints = 20})
        project.Sprints.Add(New Sprint With {.Name = "A", .Status = SprintStatus.Completed, .EndDate = Date.Today.AddDays(-30), .CommittedPoints = 10, .CompletedPoints = 10})
        project.Sprints.Add(New Sprint With {.Name = "B", .Status = SprintStatus.Completed, .EndDate = Date.Today.AddDays(-15), .CommittedPoints = 0, .CompletedPoints = 10})

        Dim velocity As New VelocityViewModel(NewProjectService(project), New MetricsService())

        Assert.Equal({"A", "B", "C"}, velocity.VelocityChartData.Select(Function(point) point.Label))
        ' Velocities in end-date order are 10, 10 and 20, so the later half is higher.
        Assert.Equal("Increasing", velocity.VelocityTrend)
        ' B commits 0 and is skipped, since its ratio would divide by zero; A gives 10/10 and C
        ' gives 20/20, so the score is 1.0.
        Assert.Equal(1.0, velocity.PredictabilityScore)
    End Sub

    <Fact>
    Public Sub DashboardShowsVelocityAndTheActiveSprintsProgress()
        Dim service = ServiceWithTwoCompletedSprints()
        ' The navigation factory returns Nothing; nothing in this test navigates.
        Dim dashboard As New DashboardViewModel(service, New FakeDialogService(), New MetricsService(), New SprintNavigationService(Function(viewModelType) Nothing))
        Assert.Equal(8.0, dashboard.AverageVelocity)
        Assert.Equal({5.0, 11.0}, dashboard.VelocityTrendData.Select(Function(point) point.Y))
        ' Both sprints are completed, so none is active yet.
        Assert.False(dashboard.HasActiveSprint)

        ' The same dashboard instance, built before sprint 3 existed, must reflect every change
        ' below when it is read again.
        Dim third = service.CreateSprint("Sprint 3", "Ship it", Date.Today, Date.Today.AddDays(13))
        Dim docs As New BacklogItem With {.Title = "Docs", .StoryPoints = 4}
        Dim audit As New BacklogItem With {.Title = "Audit", .StoryPoints = 6}
        service.CurrentProject.Backlog.Add(docs)
        service.CurrentProject.Backlog.Add(audit)
        service.AssignItemToSprint(docs.Id, third.Id)
        service.AssignItemToSprint(audit.Id, third.Id)
        service.StartSprint(third.Id)
        ' Docs is marked done after the sprint starts; the committed 10 points stay and only the
        ' completed figure moves.
        docs.Status = SprintItemStatus.Done

        Assert.True(dashboard.HasActiveSprint)
        ' Committed is 4 + 6 = 10, completed is the done docs item's 4, and progress is 4 / 10 =
        ' 40 percent.
        Assert.Equal(("Sprint 3", 10, 4, 40.0), (dashboard.ActiveSprintName, dashboard.CommittedPoints, dashboard.CompletedPoints, dashboard.SprintProgressPercent))
        ' Audit is still to do and docs is done, one item each, listed to-do first.
        Assert.Equal({(SprintItemStatus.ToDo, 1), (SprintItemStatus.Done, 1)}, dashboard.ItemsByStatus.Select(Function(entry) (entry.Status, entry.Count)))
    End Sub

    ''' <summary>
    ''' Only unfinished work is listed: overdue means due before today; open impediments include
    ''' escalated ones; rollovers are chronic from two; workload counts active members' unfinished
    ''' points; only proposed and in-progress epics are summarised.
    ''' </summary>
    <Fact>
    Public Sub DashboardListsOnlyOpenWork()
        Dim project As New SprintProject With {.Name = "Open work"}
        Dim ana As New TeamMember With {.FirstName = "Ana", .LastName = "Lima"}
        Dim bo As New TeamMember With {.FirstName = "Bo", .IsActive = False}
        project.TeamMembers.Add(ana)
        project.TeamMembers.Add(bo)
        Dim epic As New Epic With {.Name = "Search", .Status = EpicStatus.InProgress}
        project.Epics.Add(epic)
        project.Epics.Add(New Epic With {.Name = "Old", .Status = EpicStatus.Done})
        ' This is the only item that is overdue, unfinished and rolled over at least twice, so it
        ' is the single entry in both lists.
        Dim overdue As New BacklogItem With {.Title = "Overdue", .DueDate = Date.Today.AddDays(-1), .AssigneeId = ana.Id, .StoryPoints = 5, .EpicId = epic.Id, .RolloverCount = 2}
        project.Backlog.Add(overdue)
        ' Due today is not yet overdue, and one rollover is below the chronic threshold.
        project.Backlog.Add(New BacklogItem With {.Title = "Due today", .DueDate = Date.Today, .RolloverCount = 1})
        ' Past due with three rollovers but done, so it is kept out of both lists and out of Ana's
        ' workload, yet its 3 points count as completed for the epic.
        project.Backlog.Add(New BacklogItem With {.Title = "Done late", .DueDate = Date.Today.AddDays(-3), .Status = SprintItemStatus.Done, .AssigneeId = ana.Id, .StoryPoints = 3, .EpicId = epic.Id, .RolloverCount = 3})
        ' Bo is inactive, so these 8 points give Bo no workload entry.
        project.Backlog.Add(New BacklogItem With {.Title = "Bo's", .AssigneeId = bo.Id, .StoryPoints = 8})
        project.Impediments.Add(New Impediment With {.Title = "Open", .Status = ImpedimentStatus.Open})
        project.Impediments.Add(New Impediment With {.Title = "Escalated", .Status = ImpedimentStatus.Escalated})
        project.Impediments.Add(New Impediment With {.Title = "Resolved", .Status = ImpedimentStatus.Resolved})
        ' Each retrospective holds one open and one completed action; only the open ones, First
        ' and Second, are listed, in retrospective order.
        For Each actionText In {"First", "Second"}
            Dim retro As New SprintRetrospective()
            retro.ActionItems.Add(New RetroItem With {.Text = actionText})
            retro.ActionItems.Add(New RetroItem With {.Text = "Done", .IsCompleted = True})
            project.Retrospectives.Add(retro)
        Next

        Dim dashboard As New DashboardViewModel(NewProjectService(project), New FakeDialogService(), New MetricsService(), New SprintNavigationService(Function(viewModelType) Nothing))

        Assert.Same(overdue, Assert.Single(dashboard.OverdueItems))
        Assert.Same(overdue, Assert.Single(dashboard.ChronicRollovers))
        ' Open plus Escalated make 2; Resolved is left out.
        Assert.Equal(2, dashboard.OpenImpedimentCount)
        Assert.Equal({"First", "Second"}, dashboard.OpenRetroActions.Select(Function(action) action.Text))
        ' The member name joins first and last name; Ana's 5 points come from the overdue item
        ' alone.
        Assert.Equal(("Ana Lima", 5), Assert.Single(dashboard.TeamWorkload.Select(Function(entry) (entry.MemberName, entry.AssignedPoints))))
        ' Search totals 5 + 3 = 8 points with 3 completed; the done epic Old is not summarised.
        Assert.Equal(("Search", 8, 3), Assert.Single(dashboard.EpicProgressSummary.Select(Function(entry) (entry.EpicName, entry.TotalPoints, entry.CompletedPoints))))
    End Sub

    ''' <summary>
    ''' Built as the sprint screens build it: sprint 1 commits 8 points, finishes 5 and rolls the
    ''' 3-point item into sprint 2, which commits 11 and finishes them all.
    ''' </summary>
    Private Shared Function ServiceWithTwoCompletedSprints() As SprintProjectService
        Dim service = NewProjectService()
        Dim login As New BacklogItem With {.Title = "Login", .StoryPoints = 5}
        Dim search As New BacklogItem With {.Title = "Search", .StoryPoints = 3}
        Dim export As New BacklogItem With {.Title = "Export", .StoryPoints = 8}
        For Each item In {login, search, export}
            service.CurrentProject.Backlog.Add(item)
        Next
        Dim first = service.CreateSprint("Sprint 1", "", Date.Today.AddDays(-28), Date.Today.AddDays(-15))
        Dim second = service.CreateSprint("Sprint 2", "", Date.Today.AddDays(-14), Date.Today.AddDays(-1))
        service.AssignItemToSprint(login.Id, first.Id)
        service.AssignItemToSprint(search.Id, first.Id)
        service.StartSprint(first.Id)
        ' Sprint 1 closes with login done and search rolled over, giving a velocity of 5 against 8
        ' committed.
        service.CompleteSprint(first.Id, New SprintClosureResult With {.Confirmed = True, .MarkDoneItemIds = New List(Of Guid) From {login.Id}, .RolloverItemIds = New List(Of Guid) From {search.Id}})
        ' Only export is assigned directly; the rolled search item joins it, so sprint 2 commits 3
        ' + 8 = 11.
        service.AssignItemToSprint(export.Id, second.Id)
        service.StartSprint(second.Id)
        ' No rollover list is given, since both remaining items are marked done.
        service.CompleteSprint(second.Id, New SprintClosureResult With {.Confirmed = True, .MarkDoneItemIds = New List(Of Guid) From {search.Id, export.Id}})
        Return service
    End Function

End Class
