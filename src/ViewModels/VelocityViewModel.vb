' Builds the velocity screen's chart series, per-sprint comparison table and summary figures from
' the completed sprints of the loaded project. RefreshData runs at construction when a project is
' already loaded and again whenever the project service reports ProjectLoaded or SprintCompleted.
' It clears and refills the same collections each time instead of replacing them. The three chart
' series and the table share one x index per completed sprint, ordered by end date, so points at
' the same index describe the same sprint. ExportReport hands the project's sprints to
' SprintReportService in CSV or PDF form.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
    ''' <summary>
    ''' One row of the sprint comparison table; Velocity holds the same completed-points value as
    ''' Completed, and TeamMood is empty when the sprint has no recorded retrospective mood.
    ''' </summary>
    Public Class SprintComparisonRow
        Public Property SprintName As String
        Public Property Committed As Integer
        Public Property Completed As Integer
        Public Property Velocity As Integer
        Public Property RolloverCount As Integer
        Public Property TeamMood As String
    End Class

    Public Class VelocityViewModel
        Inherits ViewModelBase

        Private ReadOnly _projectService As ISprintProjectService
        Private ReadOnly _metricsService As IMetricsService

        Private _velocityChartData As ObservableCollection(Of ChartPoint)
        Private _averageVelocityLine As ObservableCollection(Of ChartPoint)
        Private _commitmentComparisonCommitted As ObservableCollection(Of ChartPoint)
        Private _commitmentComparisonCompleted As ObservableCollection(Of ChartPoint)
        Private _sprintComparisonTable As ObservableCollection(Of SprintComparisonRow)

        Private _averageVelocity As Double
        ''' <summary>
        ''' Starts as "N/A" so the trend reads as unknown until RefreshData sees at least three
        ''' completed sprints.
        ''' </summary>
        Private _velocityTrend As String = "N/A"
        Private _predictabilityScore As Double

        Public Sub New(projectService As ISprintProjectService, metricsService As IMetricsService)
            _projectService = projectService
            _metricsService = metricsService

            _velocityChartData = New ObservableCollection(Of ChartPoint)()
            _averageVelocityLine = New ObservableCollection(Of ChartPoint)()
            _commitmentComparisonCommitted = New ObservableCollection(Of ChartPoint)()
            _commitmentComparisonCompleted = New ObservableCollection(Of ChartPoint)()
            _sprintComparisonTable = New ObservableCollection(Of SprintComparisonRow)()

            ' Both events trigger a full rebuild, so a newly loaded project or a sprint that has
            ' just been completed shows up in the charts without reopening the view.
            ListenTo(_projectService, "ProjectLoaded", Sub(s, e) RefreshData())
            ListenTo(_projectService, "SprintCompleted", Sub(s, e) RefreshData())

            If _projectService.IsProjectLoaded Then
                RefreshData()
            End If
        End Sub

        Public Property VelocityChartData As ObservableCollection(Of ChartPoint)
            Get
                Return _velocityChartData
            End Get
            Set(value As ObservableCollection(Of ChartPoint))
                SetProperty(_velocityChartData, value)
            End Set
        End Property

        Public Property AverageVelocityLine As ObservableCollection(Of ChartPoint)
            Get
                Return _averageVelocityLine
            End Get
            Set(value As ObservableCollection(Of ChartPoint))
                SetProperty(_averageVelocityLine, value)
            End Set
        End Property

        Public Property CommitmentComparisonCommitted As ObservableCollection(Of ChartPoint)
            Get
                Return _commitmentComparisonCommitted
            End Get
            Set(value As ObservableCollection(Of ChartPoint))
                SetProperty(_commitmentComparisonCommitted, value)
            End Set
        End Property

        Public Property CommitmentComparisonCompleted As ObservableCollection(Of ChartPoint)
            Get
                Return _commitmentComparisonCompleted
            End Get
            Set(value As ObservableCollection(Of ChartPoint))
                SetProperty(_commitmentComparisonCompleted, value)
            End Set
        End Property

        Public Property SprintComparisonTable As ObservableCollection(Of SprintComparisonRow)
            Get
                Return _sprintComparisonTable
            End Get
            Set(value As ObservableCollection(Of SprintComparisonRow))
                SetProperty(_sprintComparisonTable, value)
            End Set
        End Property

        Public Property AverageVelocity As Double
            Get
                Return _averageVelocity
            End Get
            Set(value As Double)
                SetProperty(_averageVelocity, value)
            End Set
        End Property

        Public Property VelocityTrend As String
            Get
                Return _velocityTrend
            End Get
            Set(value As String)
                SetProperty(_velocityTrend, value)
            End Set
        End Property

        Public Property PredictabilityScore As Double
            Get
                Return _predictabilityScore
            End Get
            Set(value As Double)
                SetProperty(_predictabilityScore, value)
            End Set
        End Property

        ''' <summary>
        ''' Created on first access and reused afterwards; its action ignores the command parameter.
        ''' </summary>
        Private _exportVelocityReportCommand As RelayCommand
        Public ReadOnly Property ExportVelocityReportCommand As RelayCommand
            Get
                If _exportVelocityReportCommand Is Nothing Then
                    _exportVelocityReportCommand = New RelayCommand(Sub(param) ExportReport(), Nothing)
                End If
                Return _exportVelocityReportCommand
            End Get
        End Property

        Private Sub RefreshData()
            ' Clearing comes before the loaded check so that the charts and table are emptied when
            ' no project is loaded.
            _velocityChartData.Clear()
            _averageVelocityLine.Clear()
            _commitmentComparisonCommitted.Clear()
            _commitmentComparisonCompleted.Clear()
            _sprintComparisonTable.Clear()

            If Not _projectService.IsProjectLoaded Then Return

            ' Only Completed sprints count toward velocity; ordering by EndDate makes index 0 the
            ' earliest sprint.
            Dim completedSprints = _projectService.CurrentProject.Sprints _
                .Where(Function(s) s.Status = SprintStatus.Completed) _
                .OrderBy(Function(s) s.EndDate) _
                .ToList()

            ' With no completed sprints the summaries are reset and the loop, trend and ratio
            ' steps are skipped.
            If completedSprints.Count = 0 Then
                AverageVelocity = 0.0
                VelocityTrend = "N/A"
                PredictabilityScore = 0.0
                Return
            End If

            Dim index = 0
            Dim velocities = New List(Of Integer)()
            Dim cumulativeVelocity = 0.0

            For Each completedSprint In completedSprints
                Dim sprintName = completedSprint.Name
                Dim completed = completedSprint.CompletedPoints

                ' A sprint's velocity is its CompletedPoints; the same value feeds the velocity
                ' series, the completed comparison series and the table row.
                _velocityChartData.Add(New ChartPoint With {.X = index, .Y = completed, .Label = sprintName})
                _commitmentComparisonCommitted.Add(New ChartPoint With {.X = index, .Y = completedSprint.CommittedPoints, .Label = sprintName})
                _commitmentComparisonCompleted.Add(New ChartPoint With {.X = index, .Y = completed, .Label = sprintName})

                velocities.Add(completed)
                cumulativeVelocity += completed

                ' Running average line
                Dim runningAverage = cumulativeVelocity / velocities.Count
                ' The running average divides points so far by sprints so far, so velocities 10,
                ' 20, 30 plot as 10, 15, 20.
                _averageVelocityLine.Add(New ChartPoint With {.X = index, .Y = runningAverage, .Label = sprintName})

                ' Comparison table row
                Dim mood = ""
                ' Only the first retrospective matching this sprint is used; a missing
                ' retrospective or an unset mood leaves the mood empty.
                Dim retro = _projectService.CurrentProject.Retrospectives.FirstOrDefault(Function(r) r.SprintId = completedSprint.Id)
                If retro IsNot Nothing Then
                    If retro.TeamMood.HasValue Then
                        mood = retro.TeamMood.Value.ToString()
                    End If
                End If

                ' Counts backlog items that originally belonged to this sprint and have been
                ' rolled over at least once, wherever they sit now.
                Dim rolloverCount = _projectService.CurrentProject.Backlog.Where(Function(b) b.OriginalSprintId.HasValue AndAlso b.OriginalSprintId.Value = completedSprint.Id AndAlso b.RolloverCount > 0).Count()

                _sprintComparisonTable.Add(New SprintComparisonRow With {
                    .SprintName = sprintName,
                    .Committed = completedSprint.CommittedPoints,
                    .Completed = completed,
                    .Velocity = completed,
                    .RolloverCount = rolloverCount,
                    .TeamMood = mood
                })

                index += 1
            Next

            ' Calculate Average Velocity
            AverageVelocity = If(velocities.Count > 0, velocities.Average(), 0.0)

            ' Calculate Velocity Trend
            If velocities.Count >= 3 Then
                ' Compares the average of the first n \ 2 sprints with that of the rest, so with
                ' an odd count the later half gets the extra sprint. Example for 10, 12, 20, 22,
                ' 24: first half 11, second half 22, which exceeds 11 * 1.1 = 12.1, so Increasing.
                ' A change within 10% either way is Stable.
                Dim firstHalfAvg = velocities.Take(velocities.Count \ 2).Average()
                Dim secondHalfAvg = velocities.Skip(velocities.Count \ 2).Average()

                If secondHalfAvg > firstHalfAvg * 1.1 Then
                    VelocityTrend = "Increasing"
                ElseIf secondHalfAvg < firstHalfAvg * 0.9 Then
                    VelocityTrend = "Decreasing"
                Else
                    VelocityTrend = "Stable"
                End If
            Else
                VelocityTrend = "N/A"
            End If

            ' Calculate Predictability Score
            Dim ratios = completedSprints _
                .Where(Function(s) s.CommittedPoints > 0) _
                .Select(Function(s) CDbl(s.CompletedPoints) / CDbl(s.CommittedPoints)) _
                .ToList()
            ' Predictability is the mean of completed/committed ratios as a fraction, not a
            ' percentage; sprints with zero committed points are left out to avoid dividing by
            ' zero. Example: 20 of 25 and 30 of 30 give (0.8 + 1.0) / 2 = 0.9, and overdelivery
            ' can push it above 1.
            PredictabilityScore = If(ratios.Count > 0, ratios.Average(), 0.0)
        End Sub

        Private Sub ExportReport()
            ' Does nothing without a loaded project, since the export reads CurrentProject.
            If Not _projectService.IsProjectLoaded Then Return

            SprintExportWorkflow.Export("Velocity Report.csv", "CSV report (*.csv)|*.csv|PDF report (*.pdf)|*.pdf", Sub(filePath)
                                                                                                                 Dim reportService = New SprintReportService()
                                                                                                                 ' The format follows the extension of the path
                                                                                                                 ' passed to the callback, compared without regard to
                                                                                                                 ' case; any extension other than .pdf produces CSV.
                                                                                                                 If System.IO.Path.GetExtension(filePath).Equals(".pdf", System.StringComparison.OrdinalIgnoreCase) Then
                                                                                                                     ' The PDF variant also receives the project itself;
                                                                                                                     ' both variants get every sprint of the project, not
                                                                                                                     ' only the completed ones shown on screen.
                                                                                                                     reportService.ExportVelocityReportPdf(_projectService.CurrentProject.Sprints, _projectService.CurrentProject, filePath)
                                                                                                                 Else
                                                                                                                     reportService.ExportVelocityReportCsv(_projectService.CurrentProject.Sprints, filePath)
                                                                                                                 End If
                                                                                                             End Sub)
        End Sub

    End Class
End Namespace
