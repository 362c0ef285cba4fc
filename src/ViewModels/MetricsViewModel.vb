' Computes flow metrics for the loaded project and exposes them as chart series and averages for a
' metrics view. The constructor subscribes to the project service's ProjectLoaded and
' SprintCompleted events, and both call RefreshData. RefreshData empties all five collections in
' place and then refills them from the backlog and from the completed sprints. Because the same
' collection instances are reused, anything bound to them sees the change through their collection
' notifications. The export command works separately from the charts: it builds a per-sprint CSV
' from the metrics service.
Imports System.Collections.ObjectModel
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums

Namespace ViewModels

    Public Class MetricsViewModel
        Inherits Phantom_Planner.ViewModels.Base.ViewModelBase

        Private ReadOnly _projectService As Services.Interfaces.ISprintProjectService
        Private ReadOnly _metricsService As Services.Interfaces.IMetricsService

        ' Data
        Private _cycleTimeDistribution As New ObservableCollection(Of ChartPoint)()
        Private _leadTimeDistribution As New ObservableCollection(Of ChartPoint)()
        Private _throughputData As New ObservableCollection(Of ChartPoint)()
        Private _cumulativeFlowData As New ObservableCollection(Of CfdDataPoint)()
        Private _scopeChangeData As New ObservableCollection(Of ChartPoint)()

        ' Properties
        Public Property CycleTimeDistribution As ObservableCollection(Of ChartPoint)
            Get
                Return _cycleTimeDistribution
            End Get
            Set(value As ObservableCollection(Of ChartPoint))
                SetProperty(_cycleTimeDistribution, value)
            End Set
        End Property

        Public Property LeadTimeDistribution As ObservableCollection(Of ChartPoint)
            Get
                Return _leadTimeDistribution
            End Get
            Set(value As ObservableCollection(Of ChartPoint))
                SetProperty(_leadTimeDistribution, value)
            End Set
        End Property

        Public Property ThroughputData As ObservableCollection(Of ChartPoint)
            Get
                Return _throughputData
            End Get
            Set(value As ObservableCollection(Of ChartPoint))
                SetProperty(_throughputData, value)
            End Set
        End Property

        Public Property CumulativeFlowData As ObservableCollection(Of CfdDataPoint)
            Get
                Return _cumulativeFlowData
            End Get
            Set(value As ObservableCollection(Of CfdDataPoint))
                SetProperty(_cumulativeFlowData, value)
            End Set
        End Property

        Public Property ScopeChangeData As ObservableCollection(Of ChartPoint)
            Get
                Return _scopeChangeData
            End Get
            Set(value As ObservableCollection(Of ChartPoint))
                SetProperty(_scopeChangeData, value)
            End Set
        End Property

        ''' <summary>
        ''' Cycle and lead time averages are in whole days per item, and the throughput average is
        ''' in Done items per completed sprint.
        ''' </summary>
        Private _averageCycleTime As Double
        Public Property AverageCycleTime As Double
            Get
                Return _averageCycleTime
            End Get
            Set(value As Double)
                SetProperty(_averageCycleTime, value)
            End Set
        End Property

        Private _averageLeadTime As Double
        Public Property AverageLeadTime As Double
            Get
                Return _averageLeadTime
            End Get
            Set(value As Double)
                SetProperty(_averageLeadTime, value)
            End Set
        End Property

        Private _averageThroughput As Double
        Public Property AverageThroughput As Double
            Get
                Return _averageThroughput
            End Get
            Set(value As Double)
                SetProperty(_averageThroughput, value)
            End Set
        End Property

        Private _exportMetricsCommand As Phantom_Planner.ViewModels.Base.RelayCommand
        Public ReadOnly Property ExportMetricsCommand As Phantom_Planner.ViewModels.Base.RelayCommand
            Get
                If _exportMetricsCommand Is Nothing Then
                    ' The command parameter is ignored, and ExportMetrics itself returns early
                    ' when no project is loaded.
                    _exportMetricsCommand = New Phantom_Planner.ViewModels.Base.RelayCommand(Sub(param) ExportMetrics(), Nothing)
                End If
                Return _exportMetricsCommand
            End Get
        End Property

        Public Sub New(projectService As Services.Interfaces.ISprintProjectService, metricsService As Services.Interfaces.IMetricsService)
            _projectService = projectService
            _metricsService = metricsService

            ' Subscribe to project events
            ListenTo(Of Services.Interfaces.ISprintProjectService)(_projectService, NameOf(Services.Interfaces.ISprintProjectService.ProjectLoaded),
            Sub(s, e) RefreshData())

            ListenTo(Of Services.Interfaces.ISprintProjectService)(_projectService, NameOf(Services.Interfaces.ISprintProjectService.SprintCompleted),
            Sub(s, e) RefreshData())

            ' This covers a view model created after a project is already open, when ProjectLoaded
            ' has already fired and will not trigger a first fill.
            If _projectService.IsProjectLoaded Then
                RefreshData()
            End If
        End Sub

        Private Sub RefreshData()
            ' Clearing happens before the loaded check, so with no project every chart series ends
            ' up empty.
            _cycleTimeDistribution.Clear()
            _leadTimeDistribution.Clear()
            _throughputData.Clear()
            _cumulativeFlowData.Clear()
            _scopeChangeData.Clear()

            If Not _projectService.IsProjectLoaded Then Return

            Dim backlog = _projectService.CurrentProject.Backlog
            ' Completed sprints are ordered by EndDate, and this order sets the X index used by
            ' the throughput, CFD and scope charts; the CSV export orders by SprintNumber instead.
            Dim completedSprints = _projectService.CurrentProject.Sprints.
            Where(Function(s) s.Status = SprintStatus.Completed).
            OrderBy(Function(s) s.EndDate).ToList()

            CalculateCycleTimes(backlog)
            CalculateLeadTimes(backlog)
            CalculateThroughput(completedSprints)
            CalculateCfd(completedSprints, backlog)
            CalculateScopeChange(completedSprints)
        End Sub

        Private Sub CalculateCycleTimes(backlog As ObservableCollection(Of BacklogItem))
            Dim allCycleTimes As New List(Of Integer)()

            ' Only Done items that have both dates take part, so an item finished without a
            ' recorded start is left out here but still counts toward lead time.
            For Each item In backlog.Where(Function(b) b.Status = SprintItemStatus.Done AndAlso b.StartedDate.HasValue AndAlso b.CompletedDate.HasValue)
                ' CInt rounds the fractional day count to the nearest integer, with halves going
                ' to the even value: 2.5 days becomes 2 and 3.5 becomes 4. A negative span, where
                ' the completion precedes the start, is dropped on the next line.
                Dim cycleTime = CInt((item.CompletedDate.Value - item.StartedDate.Value).TotalDays)
                If cycleTime >= 0 Then allCycleTimes.Add(cycleTime)
            Next

            ' With no usable items the average becomes 0 and no histogram points are added.
            If allCycleTimes.Count = 0 Then
                AverageCycleTime = 0
                Return
            End If

            AverageCycleTime = allCycleTimes.Average()

            ' Create distribution (simple histogram)
            Dim distribution As New Dictionary(Of Integer, Integer)() ' Day → Count
            ' This counts how many items share each day value: cycle times [2, 3, 2, 5] give {2:
            ' 2, 3: 1, 5: 1}, and the average above is 3.
            For Each days In allCycleTimes
                If Not distribution.ContainsKey(days) Then distribution(days) = 0
                distribution(days) += 1
            Next

            ' Points are emitted in ascending day order, and days with no items get no point at
            ' all, so the X values can have gaps, e.g. 2, 3, 5.
            For Each kvp In distribution.OrderBy(Function(k) k.Key)
                _cycleTimeDistribution.Add(New ChartPoint With {.X = kvp.Key, .Y = kvp.Value, .Label = $"{kvp.Key}d"})
            Next
        End Sub

        Private Sub CalculateLeadTimes(backlog As ObservableCollection(Of BacklogItem))
            Dim allLeadTimes As New List(Of Integer)()

            ' Lead time runs from CreatedDate rather than StartedDate, so the only date it
            ' requires is a completion date.
            For Each item In backlog.Where(Function(b) b.Status = SprintItemStatus.Done AndAlso b.CompletedDate.HasValue)
                ' Rounding and the negative-span filter work the same way as in
                ' CalculateCycleTimes, e.g. created on day 0 at noon and completed on day 4 at
                ' midnight is 3.5 days, which CInt turns into 4.
                Dim leadTime = CInt((item.CompletedDate.Value - item.CreatedDate).TotalDays)
                If leadTime >= 0 Then allLeadTimes.Add(leadTime)
            Next

            If allLeadTimes.Count = 0 Then
                AverageLeadTime = 0
                Return
            End If

            AverageLeadTime = allLeadTimes.Average()

            ' Create distribution
            Dim distribution As New Dictionary(Of Integer, Integer)()
            For Each days In allLeadTimes
                If Not distribution.ContainsKey(days) Then distribution(days) = 0
                distribution(days) += 1
            Next

            For Each kvp In distribution.OrderBy(Function(k) k.Key)
                _leadTimeDistribution.Add(New ChartPoint With {.X = kvp.Key, .Y = kvp.Value, .Label = $"{kvp.Key}d"})
            Next
        End Sub

        Private Sub CalculateThroughput(completedSprints As List(Of Sprint))
            Dim allThroughputs As New List(Of Integer)()
            Dim index As Integer = 0

            For Each sprint In completedSprints
                ' Throughput counts items assigned to this sprint whose current status is Done, so
                ' it reflects the backlog as it is now, not as it was when the sprint closed.
                Dim throughput = _projectService.CurrentProject.Backlog.
                Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = sprint.Id AndAlso
                                  b.Status = SprintItemStatus.Done).
                Count()

                ' X is the position in EndDate order and the sprint name is the label. A sprint
                ' with no Done items still gets a point with Y = 0.
                _throughputData.Add(New ChartPoint With {.X = index, .Y = throughput, .Label = sprint.Name})
                allThroughputs.Add(throughput)
                index += 1
            Next

            ' Zero-throughput sprints count toward the average: sprints with 4, 0 and 5 Done items
            ' give 3. With no completed sprints the average is 0.
            AverageThroughput = If(allThroughputs.Count > 0, allThroughputs.Average(), 0)
        End Sub

        Private Sub CalculateCfd(completedSprints As List(Of Sprint), backlog As ObservableCollection(Of BacklogItem))
            ' For each sprint, count how many items it had at different workflow stages
            Dim sprintIndex As Integer = 0

            For Each sprint In completedSprints
                ' Each CFD point is built from the items' current statuses, so the bands are a
                ' present-day snapshot grouped by sprint rather than a history of past states.
                Dim sprintItems = backlog.Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = sprint.Id).ToList()

                _cumulativeFlowData.Add(New CfdDataPoint With {
               .SprintIndex = sprintIndex,
               .Label = sprint.Name,
               .BacklogCount = sprintItems.Where(Function(b) b.Status = SprintItemStatus.Backlog OrElse b.Status = SprintItemStatus.Ready).Count(),
               .ToDoCount = sprintItems.Where(Function(b) b.Status = SprintItemStatus.ToDo).Count(),
               .InProgressCount = sprintItems.Where(Function(b) b.Status = SprintItemStatus.InProgress).Count(),
               .InReviewCount = sprintItems.Where(Function(b) b.Status = SprintItemStatus.InReview).Count(),
               .TestingCount = sprintItems.Where(Function(b) b.Status = SprintItemStatus.Testing).Count(),
               .DoneCount = sprintItems.Where(Function(b) b.Status = SprintItemStatus.Done).Count()
           })

                sprintIndex += 1
            Next
        End Sub

        Private Sub CalculateScopeChange(completedSprints As List(Of Sprint))
            ' Track scope added over time
            Dim index As Integer = 0

            For Each sprint In completedSprints
                Dim addedPoints As Integer = 0

                ' A sprint with no burndown list or an empty one is plotted with 0 added points
                ' rather than being skipped, so the X indices stay aligned with the other
                ' per-sprint charts.
                If sprint.DailyBurndown IsNot Nothing AndAlso sprint.DailyBurndown.Count > 0 Then
                    addedPoints = sprint.DailyBurndown.Sum(Function(b) b.AddedPoints)
                End If

                _scopeChangeData.Add(New ChartPoint With {.X = index, .Y = addedPoints, .Label = sprint.Name})
                index += 1
            Next
        End Sub

        Private Sub ExportMetrics()
            If Not _projectService.IsProjectLoaded Then Return

            ' The lambda receives the chosen path and writes the whole report there. The header
            ' columns must stay in the same order as the values passed to CsvReport.Row below.
            Services.SprintExportWorkflow.Export("Sprint Metrics.csv", "CSV report (*.csv)|*.csv",
            Sub(path)
                Dim lines = New List(Of String) From {"Sprint,Committed,Completed,Throughput,Predictability,ScopeAdded"}

                ' Only Completed sprints are exported, ordered by SprintNumber, and their
                ' throughput and scope change come from the metrics service rather than from the
                ' chart calculations above.
                For Each sprint In _projectService.CurrentProject.Sprints.Where(Function(s) s.Status = SprintStatus.Completed).OrderBy(Function(s) s.SprintNumber)
                    lines.Add(Phantom_Planner.Services.CsvReport.Row(
                    sprint.Name, sprint.CommittedPoints, sprint.CompletedPoints,
                    _metricsService.CalculateThroughput(sprint, _projectService.CurrentProject.Backlog),
                    If(sprint.CommittedPoints > 0, CDbl(sprint.CompletedPoints) / sprint.CommittedPoints, 0.0),
                    _metricsService.CalculateSprintScopeChange(sprint)))
                Next

                ' The header is always the first line, so a project with no completed sprints
                ' still produces a header-only file; Encoding.UTF8 writes a byte order mark at the
                ' start.
                IO.File.WriteAllLines(path, lines, Text.Encoding.UTF8)
            End Sub)
        End Sub

    End Class

End Namespace
