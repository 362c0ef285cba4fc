Imports System.IO
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Xunit

Public Class MetricsTests

    ''' <summary>
    ''' Only completed sprints count, the newest taken by sprint number whatever their order in the
    ''' list.
    ''' </summary>
    <Fact>
    Public Sub VelocityAndItsAverageOverTheLastSprints()
        Dim metrics As New MetricsService()
        Dim sprints = {
            New Sprint With {.SprintNumber = 3, .Status = SprintStatus.Completed, .CompletedPoints = 25},
            New Sprint With {.SprintNumber = 1, .Status = SprintStatus.Completed, .CompletedPoints = 20},
            New Sprint With {.SprintNumber = 2, .Status = SprintStatus.Completed, .CompletedPoints = 30},
            New Sprint With {.SprintNumber = 4, .Status = SprintStatus.Active, .CompletedPoints = 99}}

        Assert.Equal(25, metrics.CalculateVelocity(sprints(0)))
        Assert.Equal(25.0, metrics.CalculateAverageVelocity(sprints))
        Assert.Equal(27.5, metrics.CalculateAverageVelocity(sprints, 2))
        Assert.Equal(0.0, metrics.CalculateAverageVelocity(sprints, 0))
    End Sub

    ''' <summary>
    ''' Cycle time runs from start to finish, lead time from creation to finish, in days with
    ''' fractions; without the dates they need there is no value rather than zero.
    ''' </summary>
    <Fact>
    Public Sub CycleAndLeadTimeCountDaysBetweenTheirDates()
        Dim metrics As New MetricsService()
        Dim created = New Date(2024, 3, 1)
        Dim finished As New BacklogItem With {.CreatedDate = created, .StartedDate = created.AddDays(1), .CompletedDate = created.AddDays(2.5)}
        Dim neverStarted As New BacklogItem With {.CreatedDate = created, .CompletedDate = created.AddDays(4)}
        Dim open As New BacklogItem With {.CreatedDate = created, .StartedDate = created}

        Assert.Equal((1.5, 2.5), (metrics.CalculateCycleTime(finished).Value, metrics.CalculateLeadTime(finished).Value))
        Assert.Null(metrics.CalculateCycleTime(neverStarted))
        Assert.Equal(4.0, metrics.CalculateLeadTime(neverStarted))
        Assert.Equal((False, False), (metrics.CalculateCycleTime(open).HasValue, metrics.CalculateLeadTime(open).HasValue))
    End Sub

    <Fact>
    Public Sub ThroughputCountsTheSprintsDoneItems()
        Dim sprint As New Sprint()
        Dim backlog = {
            New BacklogItem With {.SprintId = sprint.Id, .Status = SprintItemStatus.Done},
            New BacklogItem With {.SprintId = sprint.Id, .Status = SprintItemStatus.Done},
            New BacklogItem With {.SprintId = sprint.Id, .Status = SprintItemStatus.InProgress},
            New BacklogItem With {.SprintId = Guid.NewGuid(), .Status = SprintItemStatus.Done},
            New BacklogItem With {.Status = SprintItemStatus.Done}}

        Assert.Equal(2, New MetricsService().CalculateThroughput(sprint, backlog))
    End Sub

    ''' <summary>
    ''' 18 of 20 and 30 of 25 average to 1.05; sprints not completed or with nothing committed are
    ''' left out.
    ''' </summary>
    <Fact>
    Public Sub PredictabilityAveragesCompletedOverCommitted()
        Dim sprints = {
            New Sprint With {.Status = SprintStatus.Completed, .CommittedPoints = 20, .CompletedPoints = 18},
            New Sprint With {.Status = SprintStatus.Completed, .CommittedPoints = 25, .CompletedPoints = 30},
            New Sprint With {.Status = SprintStatus.Completed, .CommittedPoints = 0, .CompletedPoints = 7},
            New Sprint With {.Status = SprintStatus.Active, .CommittedPoints = 10, .CompletedPoints = 1}}

        Assert.Equal(1.05, New MetricsService().CalculatePredictability(sprints), 6)
    End Sub

    <Fact>
    Public Sub ScopeChangeSumsThePointsAddedEachDay()
        Dim sprint As New Sprint()
        Assert.Equal(0, New MetricsService().CalculateSprintScopeChange(sprint))
        sprint.DailyBurndown.Add(New BurndownEntry With {.AddedPoints = 3})
        sprint.DailyBurndown.Add(New BurndownEntry With {.AddedPoints = 2})

        Assert.Equal(5, New MetricsService().CalculateSprintScopeChange(sprint))
    End Sub

    ''' <summary>
    ''' 20 points over 4 days fall by 5 a day, both ends included; a sprint that ends before it
    ''' starts has no ideal line.
    ''' </summary>
    <Fact>
    Public Sub IdealBurndownFallsEvenlyToZero()
        Dim burndown As New BurndownService(NewProjectService())
        Dim start = New Date(2024, 3, 4)

        Dim ideal = burndown.CalculateIdealBurndown(20, start, start.AddDays(4))

        Assert.Equal({20.0, 15.0, 10.0, 5.0, 0.0}, ideal.Select(Function(entry) entry.IdealRemaining))
        Assert.Equal((start, start.AddDays(4)), (ideal.First().Date, ideal.Last().Date))
        Assert.Empty(burndown.CalculateIdealBurndown(20, start, start.AddDays(-1)))
    End Sub

    ''' <summary>
    ''' Opening a project records today's snapshot of its active sprint: 20 points committed on a
    ''' 10-day sprint started 3 days ago, 5 done, give an ideal of 14.
    ''' </summary>
    <Fact>
    Public Sub OpeningAProjectRecordsTodaysSnapshotOfTheActiveSprint()
        Dim service = ServiceWithActiveSprint()
        service.CurrentProject.Backlog(0).Status = SprintItemStatus.Done
        Dim path = TempPath(".sprint")
        Try
            service.SaveProjectAs(path)
            Dim reopened = NewProjectService()
            reopened.LoadProject(path)

            Dim today = reopened.ActiveSprint.DailyBurndown.Single(Function(entry) entry.Date = Date.Today)
            Assert.Equal((15, 5, 0, 14.0), (today.RemainingPoints, today.CompletedPoints, today.AddedPoints, today.IdealRemaining))
            Assert.True(reopened.HasUnsavedChanges)
        Finally
            File.Delete(path)
        End Try
    End Sub

    ''' <summary>
    ''' A second snapshot on the same day rewrites today's entry and adds the scope taken in since;
    ''' one with nothing changed leaves the project saved; a sprint that is not active gets none.
    ''' </summary>
    <Fact>
    Public Sub SnapshotsOfOneDayShareAnEntryAndAddUpNewScope()
        Dim service = ServiceWithActiveSprint()
        Dim sprint = service.ActiveSprint
        Dim burndown As New BurndownService(service)
        burndown.AutoSnapshotIfNeeded()
        Assert.Equal(2, sprint.DailyBurndown.Count)

        Dim added As New BacklogItem With {.StoryPoints = 8}
        service.CurrentProject.Backlog.Add(added)
        service.AssignItemToSprint(added.Id, sprint.Id)
        burndown.RecordDailySnapshot(sprint)
        Dim today = sprint.DailyBurndown.Last()
        Assert.Equal(2, sprint.DailyBurndown.Count)
        Assert.Equal((28, 8), (today.RemainingPoints, today.AddedPoints))

        Dim path = TempPath(".sprint")
        Try
            service.SaveProjectAs(path)
            burndown.RecordDailySnapshot(sprint)
            Assert.False(service.HasUnsavedChanges)
        Finally
            File.Delete(path)
        End Try

        Dim planned = service.CreateSprint("Next", "", Date.Today, Date.Today.AddDays(9))
        burndown.RecordDailySnapshot(planned)
        Assert.Empty(planned.DailyBurndown)
    End Sub

    ''' <summary>
    ''' An active 10-day sprint started 3 days ago with items of 5 and 15 points.
    ''' </summary>
    Private Shared Function ServiceWithActiveSprint() As SprintProjectService
        Dim service = NewProjectService()
        Dim sprint = service.CreateSprint("Sprint 1", "", Date.Today.AddDays(-3), Date.Today.AddDays(7))
        For Each points In {5, 15}
            Dim item As New BacklogItem With {.StoryPoints = points}
            service.CurrentProject.Backlog.Add(item)
            service.AssignItemToSprint(item.Id, sprint.Id)
        Next
        service.StartSprint(sprint.Id)
        Return service
    End Function

End Class
