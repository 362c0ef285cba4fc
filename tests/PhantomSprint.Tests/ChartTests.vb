Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.ViewModels
Imports Xunit

Public Class ChartTests

    ''' <summary>
    ''' An active ten-day sprint of 20 points that burned 6 points in its first two days: the
    ''' charts follow the daily entries and the projection line runs on to zero on the projected
    ''' day (14 left at 3 a day: 5 more days, day 7).
    ''' </summary>
    <Fact>
    Public Sub BurndownChartsTheSprintWithItsProjection()
        Dim start = Date.Today.AddDays(-4)
        Dim sprint As New Sprint With {.Name = "Sprint 1", .Status = SprintStatus.Active, .StartDate = start, .EndDate = start.AddDays(10), .CommittedPoints = 20}
        sprint.DailyBurndown.Add(New BurndownEntry With {.Date = start, .RemainingPoints = 20})
        sprint.DailyBurndown.Add(New BurndownEntry With {.Date = start.AddDays(2), .RemainingPoints = 14, .CompletedPoints = 6})
        Dim project As New SprintProject()
        project.Sprints.Add(sprint)

        Dim service = NewProjectService(project)
        Dim burndown As New BurndownViewModel(service)

        Assert.Same(sprint, burndown.SelectedSprint)
        Assert.Equal(11, burndown.IdealSeries.Count)
        Assert.Equal({(0, 20.0), (2, 14.0)}, burndown.ActualSeries.Select(Function(p) (p.X, p.Y)))
        Assert.Equal({(2, 14.0), (7, 0.0)}, burndown.ProjectionSeries.Select(Function(p) (p.X, p.Y)))
        Assert.Equal((20, 6, 14), (burndown.CommittedPoints, burndown.CompletedPoints, burndown.RemainingPoints))
        Assert.StartsWith("On track", burndown.ProjectionText)

        burndown.ToggleBurndownBurnupCommand.Execute(Nothing)
        Assert.Equal("Burnup Chart", burndown.ChartTitle)
        Assert.Equal({(2, 6.0), (7, 20.0)}, burndown.ProjectionSeries.Select(Function(p) (p.X, p.Y)))

        ' Another project is loaded: its own active sprint is charted.
        Dim other As New SprintProject()
        other.Sprints.Add(New Sprint With {.Name = "Other", .Status = SprintStatus.Active, .StartDate = start, .EndDate = start.AddDays(10)})
        service.CreateProject(other)
        Assert.Same(other.Sprints(0), burndown.SelectedSprint)
    End Sub

    ''' <summary>
    ''' A completed sprint holding one item in each status and a second Backlog item: the
    ''' cumulative flow puts Backlog and Ready in the backlog band and counts To Do only once.
    ''' </summary>
    <Fact>
    Public Sub MetricsChartTheCompletedSprints()
        Dim sprint As New Sprint With {.Name = "Sprint 1", .Status = SprintStatus.Completed, .EndDate = Date.Today}
        sprint.DailyBurndown.Add(New BurndownEntry With {.Date = Date.Today, .AddedPoints = 3})
        Dim project As New SprintProject()
        project.Sprints.Add(sprint)
        For Each status As SprintItemStatus In [Enum].GetValues(GetType(SprintItemStatus))
            project.Backlog.Add(New BacklogItem With {.Title = status.ToString(), .Status = status, .SprintId = sprint.Id})
        Next
        project.Backlog.Add(New BacklogItem With {.Title = "Second", .SprintId = sprint.Id})
        Dim done = project.Backlog.Single(Function(b) b.Status = SprintItemStatus.Done)
        done.CreatedDate = Date.Today.AddDays(-5)
        done.StartedDate = Date.Today.AddDays(-3)
        done.CompletedDate = Date.Today

        Dim metrics As New MetricsViewModel(NewProjectService(project), New MetricsService())

        Dim flow = Assert.Single(metrics.CumulativeFlowData)
        Assert.Equal((3, 1, 1, 1, 1, 1), (flow.BacklogCount, flow.ToDoCount, flow.InProgressCount, flow.InReviewCount, flow.TestingCount, flow.DoneCount))
        Assert.Equal((3.0, 5.0, 1.0), (metrics.AverageCycleTime, metrics.AverageLeadTime, metrics.AverageThroughput))
        Assert.Equal(3.0, Assert.Single(metrics.ScopeChangeData).Y)
    End Sub

End Class
