' Drives a burndown or burnup chart for one sprint of the loaded project. Project-service events
' rebuild the list of active and completed sprints, and that rebuild keeps or picks a selection.
' Any change of selection or of burndown/burnup mode then rebuilds the three chart series and the
' point totals. These come from the sprint's daily entries and from the burndown service's ideal
' line and projection. The series collections are created once and cleared in place, so bound
' views keep the same instances. Export renders the current series into an off-screen chart and
' saves it as a PNG; small row types for charts and reports sit alongside.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
Public Class BurndownViewModel
    Inherits ViewModelBase

#Region "Fields"

    Private ReadOnly _projectService As ISprintProjectService
    ''' <summary>
    ''' Built by the constructor from the same project service, so it needs no separate injection.
    ''' </summary>
    Private ReadOnly _burndownService As BurndownService
    Private _allSprints As ObservableCollection(Of Sprint)
    Private _selectedSprint As Sprint
    ''' <summary>
    ''' True plots remaining work (burndown) and False plots completed work (burnup); the view
    ''' starts in burndown mode.
    ''' </summary>
    Private _isBurndownView As Boolean = True

    ''' <summary>
    ''' These three collections are allocated once and refilled by RefreshChartData without going
    ''' through their property setters, so bound views see only collection-change notifications.
    ''' </summary>
    Private _idealSeries As ObservableCollection(Of ChartPoint)
    Private _actualSeries As ObservableCollection(Of ChartPoint)
    Private _projectionSeries As ObservableCollection(Of ChartPoint)

    Private _committedPoints As Integer
    Private _completedPoints As Integer
    Private _remainingPoints As Integer
    Private _projectionText As String = String.Empty

    Private _toggleBurndownBurnupCommand As RelayCommand
    Private _exportChartCommand As RelayCommand

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Subscribes first so a project loaded later still fills the list. If a project is already
    ''' loaded, the list and a default selection are built at once, and through SelectedSprint that
    ''' also builds the chart.
    ''' </summary>
    Public Sub New(projectService As ISprintProjectService)
        _projectService = projectService
        _burndownService = New BurndownService(projectService)

        _allSprints = New ObservableCollection(Of Sprint)()
        _idealSeries = New ObservableCollection(Of ChartPoint)()
        _actualSeries = New ObservableCollection(Of ChartPoint)()
        _projectionSeries = New ObservableCollection(Of ChartPoint)()

        ListenTo(_projectService, "ProjectLoaded",
            New EventHandler(Of EventArgs)(Sub(s, e) RefreshSprints()))
        ListenTo(_projectService, "SprintCompleted",
            New EventHandler(Of EventArgs)(Sub(s, e) RefreshSprints()))

        If _projectService.IsProjectLoaded Then
            RefreshSprints()
        End If
    End Sub

#End Region

#Region "Properties"

    Public Property AllSprints As ObservableCollection(Of Sprint)
        Get
            Return _allSprints
        End Get
        Set(value As ObservableCollection(Of Sprint))
            SetProperty(_allSprints, value, NameOf(AllSprints))
        End Set
    End Property

    Public Property SelectedSprint As Sprint
        Get
            Return _selectedSprint
        End Get
        Set(value As Sprint)
            ' Rebuilds the chart only when SetProperty reports a real change, so assigning the
            ' same sprint again does no work.
            If SetProperty(_selectedSprint, value, NameOf(SelectedSprint)) Then
                RefreshChartData()
            End If
        End Set
    End Property

    Public Property IsBurndownView As Boolean
        Get
            Return _isBurndownView
        End Get
        Set(value As Boolean)
            ' ChartTitle has no field of its own, so its change is raised here by hand. Every
            ' series is then rebuilt because both the ideal and the actual values depend on the
            ' mode.
            If SetProperty(_isBurndownView, value, NameOf(IsBurndownView)) Then
                OnPropertyChanged(NameOf(ChartTitle))
                RefreshChartData()
            End If
        End Set
    End Property

    Public ReadOnly Property ChartTitle As String
        Get
            Return If(_isBurndownView, "Burndown Chart", "Burnup Chart")
        End Get
    End Property

    Public Property IdealSeries As ObservableCollection(Of ChartPoint)
        Get
            Return _idealSeries
        End Get
        Set(value As ObservableCollection(Of ChartPoint))
            SetProperty(_idealSeries, value, NameOf(IdealSeries))
        End Set
    End Property

    Public Property ActualSeries As ObservableCollection(Of ChartPoint)
        Get
            Return _actualSeries
        End Get
        Set(value As ObservableCollection(Of ChartPoint))
            SetProperty(_actualSeries, value, NameOf(ActualSeries))
        End Set
    End Property

    Public Property ProjectionSeries As ObservableCollection(Of ChartPoint)
        Get
            Return _projectionSeries
        End Get
        Set(value As ObservableCollection(Of ChartPoint))
            SetProperty(_projectionSeries, value, NameOf(ProjectionSeries))
        End Set
    End Property

    Public Property CommittedPoints As Integer
        Get
            Return _committedPoints
        End Get
        Set(value As Integer)
            SetProperty(_committedPoints, value, NameOf(CommittedPoints))
        End Set
    End Property

    Public Property CompletedPoints As Integer
        Get
            Return _completedPoints
        End Get
        Set(value As Integer)
            SetProperty(_completedPoints, value, NameOf(CompletedPoints))
        End Set
    End Property

    Public Property RemainingPoints As Integer
        Get
            Return _remainingPoints
        End Get
        Set(value As Integer)
            SetProperty(_remainingPoints, value, NameOf(RemainingPoints))
        End Set
    End Property

    Public Property ProjectionText As String
        Get
            Return _projectionText
        End Get
        Set(value As String)
            SetProperty(_projectionText, value, NameOf(ProjectionText))
        End Set
    End Property

#End Region

#Region "Commands"

    Public ReadOnly Property ToggleBurndownBurnupCommand As RelayCommand
        Get
            ' Created lazily on first read and cached; with no can-execute function, toggling is
            ' never disabled.
            If _toggleBurndownBurnupCommand Is Nothing Then
                _toggleBurndownBurnupCommand = New RelayCommand(
                    Sub(param) IsBurndownView = Not _isBurndownView, Nothing)
            End If
            Return _toggleBurndownBurnupCommand
        End Get
    End Property

    Public ReadOnly Property ExportChartCommand As RelayCommand
        Get
            If _exportChartCommand Is Nothing Then
                ' Enabled only while a sprint is selected, and ExportChart repeats the check when
                ' called.
                _exportChartCommand = New RelayCommand(
                    Sub(param) ExportChart(),
                    Function(param) _selectedSprint IsNot Nothing)
            End If
            Return _exportChartCommand
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Rebuilds the sprint list in place, keeping only active and completed sprints with the newest
    ''' end date first, so the fallback selection below is the latest-ending sprint. With no project
    ''' loaded the list is just left empty.
    ''' </summary>
    Private Sub RefreshSprints()
        _allSprints.Clear()

        If _projectService.IsProjectLoaded Then
            For Each sprint In _projectService.CurrentProject.Sprints _
                .Where(Function(sp) sp.Status = SprintStatus.Active OrElse sp.Status = SprintStatus.Completed) _
                .OrderByDescending(Function(sp) sp.EndDate)
                _allSprints.Add(sprint)
            Next

            ' An existing selection is kept across refreshes while it is still listed, so a sprint
            ' of a project loaded before is dropped. A default is picked only when nothing is
            ' selected yet.
            If _selectedSprint IsNot Nothing AndAlso Not _allSprints.Contains(_selectedSprint) Then SelectedSprint = Nothing
            ' Prefers an active sprint. For example, if a completed sprint ends after the active
            ' one, the active one is still chosen; only when none is active is the top of the list
            ' taken.
            If _selectedSprint Is Nothing AndAlso _allSprints.Count > 0 Then
                SelectedSprint = _allSprints.FirstOrDefault(Function(s) s.Status = SprintStatus.Active)
                If _selectedSprint Is Nothing Then
                    SelectedSprint = _allSprints.First()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears and refills the series in place, then derives the totals and the projection text.
    ''' With no sprint selected, every total becomes zero and the text is blank.
    ''' </summary>
    Private Sub RefreshChartData()
        _idealSeries.Clear()
        _actualSeries.Clear()
        _projectionSeries.Clear()

        If _selectedSprint Is Nothing Then
            CommittedPoints = 0
            CompletedPoints = 0
            RemainingPoints = 0
            ProjectionText = String.Empty
            Return
        End If

        CommittedPoints = _selectedSprint.CommittedPoints

        Dim idealEntries = _burndownService.CalculateIdealBurndown(_selectedSprint.CommittedPoints, _selectedSprint.StartDate, _selectedSprint.EndDate)
        ' The ideal line's X is just the position of each entry the service returns, counted from
        ' 0. In burnup mode the ideal line stays flat at the committed total.
        Dim dayIndex As Integer = 0
        For Each entry In idealEntries
            If _isBurndownView Then
                _idealSeries.Add(New ChartPoint() With {.X = dayIndex, .Y = entry.IdealRemaining, .Label = $"Day {dayIndex}"})
            Else
                _idealSeries.Add(New ChartPoint() With {.X = dayIndex, .Y = _selectedSprint.CommittedPoints, .Label = $"Day {dayIndex}"})
            End If
            dayIndex += 1
        Next

        dayIndex = 0
        For Each entry In _selectedSprint.DailyBurndown.OrderBy(Function(e) e.Date)
            ' Actual X is the calendar-day offset from the sprint start, with time of day dropped
            ' on both sides, so gaps between daily entries stay gaps. With a start of Mar 1, an
            ' entry dated Mar 4 plots at X = 3.
            dayIndex = CInt((entry.Date.Date - _selectedSprint.StartDate.Date).TotalDays)
            If _isBurndownView Then
                _actualSeries.Add(New ChartPoint() With {.X = dayIndex, .Y = entry.RemainingPoints, .Label = entry.Date.ToString("MMM d")})
            Else
                _actualSeries.Add(New ChartPoint() With {.X = dayIndex, .Y = entry.CompletedPoints, .Label = entry.Date.ToString("MMM d")})
            End If
            dayIndex += 1
        Next

        ' Totals come from the latest-dated entry. With no entries nothing counts as done yet, so
        ' remaining equals committed.
        If _selectedSprint.DailyBurndown.Count > 0 Then
            Dim latest = _selectedSprint.DailyBurndown.OrderBy(Function(e) e.Date).Last()
            CompletedPoints = latest.CompletedPoints
            RemainingPoints = latest.RemainingPoints
        Else
            CompletedPoints = 0
            RemainingPoints = CommittedPoints
        End If

        ' The service gets the entries in date order plus the sprint end date; an empty result
        ' means no projection line is drawn.
        Dim projection = _burndownService.CalculateProjection(_selectedSprint.DailyBurndown.OrderBy(Function(e) e.Date).ToList(), _selectedSprint.EndDate)
        If projection.HasValue Then
            ' The projection line runs from the last actual point to no work remaining on the
            ' projected date (in burnup mode, to the latest total), in the same day units as X.
            Dim lastActual = _actualSeries.Last()
            _projectionSeries.Add(New ChartPoint() With {.X = lastActual.X, .Y = lastActual.Y, .Label = lastActual.Label})
            _projectionSeries.Add(New ChartPoint() With {.X = CInt((projection.Value.Date - _selectedSprint.StartDate.Date).TotalDays), .Y = If(_isBurndownView, 0, CompletedPoints + RemainingPoints), .Label = projection.Value.ToString("MMM d")})
            ' Compares full date-and-time values, so a projection later on the end day counts as
            ' on track only if its time is not after the stored end value.
            If projection.Value <= _selectedSprint.EndDate Then
                ProjectionText = $"On track to complete by {projection.Value:MMM d}"
            Else
                ' Late days are the full time difference rounded by CInt: end Mar 15 and
                ' projection Mar 18 give 3.
                Dim daysLate As Integer = CInt((projection.Value - _selectedSprint.EndDate).TotalDays)
                ProjectionText = $"Projected {daysLate} day(s) late ({projection.Value:MMM d})"
            End If
        Else
            ProjectionText = "Not enough data for projection"
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh chart control that is never shown, gives it the current series, and writes it
    ''' as a PNG to whatever path the export workflow passes to the callback.
    ''' </summary>
    Private Sub ExportChart()
        If _selectedSprint Is Nothing Then Return

        SprintExportWorkflow.Export("Burndown.png", "PNG image (*.png)|*.png", Sub(path)
                                                                                   Dim chart As New Phantom_Sprint.Controls.BurndownChart() With {
                                                                                       .Width = 1200,
                                                                                       .Height = 600,
                                                                                       .IdealSeries = IdealSeries,
                                                                                       .ActualSeries = ActualSeries,
                                                                                       .ProjectionSeries = ProjectionSeries
                                                                                   }
                                                                                   ' An off-screen control gets no layout pass on its
                                                                                   ' own. Without measure, arrange and update it would
                                                                                   ' render at zero size and the image would come out
                                                                                   ' blank.
                                                                                   chart.Measure(New Size(1200, 600))
                                                                                   chart.Arrange(New Rect(0, 0, 1200, 600))
                                                                                   chart.UpdateLayout()

                                                                                   ' At 96 DPI one device-independent unit is one
                                                                                   ' pixel, so the bitmap matches the 1200 by 600
                                                                                   ' layout size exactly.
                                                                                   Dim bitmap = New RenderTargetBitmap(1200, 600, 96, 96, System.Windows.Media.PixelFormats.Pbgra32)
                                                                                   bitmap.Render(chart)

                                                                                   Dim encoder = New PngBitmapEncoder()
                                                                                   encoder.Frames.Add(BitmapFrame.Create(bitmap))

                                                                                   ' File.Create replaces any existing file at the
                                                                                   ' path, and the Using block closes the stream even
                                                                                   ' if encoding throws.
                                                                                   Using stream As System.IO.FileStream = System.IO.File.Create(path)
                                                                                       encoder.Save(stream)
                                                                                   End Using
                                                                               End Sub)
    End Sub

#End Region

End Class

''' <summary>
''' One plotted point: X is a day index from the sprint start, Y a point total, and Label the axis
''' or tooltip text for it.
''' </summary>
Public Class ChartPoint
    Public Property X As Integer
    Public Property Y As Double
    Public Property Label As String
End Class

Public Class StatusCount
    Public Property Status As SprintItemStatus
    Public Property Count As Integer
End Class

Public Class TeamWorkloadEntry
    Public Property MemberName As String
    Public Property AssignedPoints As Integer
End Class

Public Class EpicProgressEntry
    Public Property EpicName As String
    Public Property CompletedPoints As Integer
    Public Property TotalPoints As Integer

    Public ReadOnly Property ProgressPercentage As Double
        Get
            ' An epic with 0 total points reports 0 instead of dividing by zero. Otherwise the
            ' value is completed over total times 100; 15 of 60 points gives 25.
            Return If(TotalPoints = 0, 0, CDbl(CompletedPoints) / TotalPoints * 100)
        End Get
    End Property
End Class

End Namespace
