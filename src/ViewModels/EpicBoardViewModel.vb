' Builds a filterable board of a project's epics, giving each one point totals, progress and a
' forecast of sprints remaining. EpicBoardViewModel rebuilds its EpicSummary list from the current
' project whenever the project service raises ProjectLoaded or DirtyStateChanged, then derives the
' filtered list from it. Changes to the search text or status filter rerun only the filter step.
' The add, edit and delete handlers change the project through the dialog and project services,
' mark it dirty and rebuild. StatusBreakdown and SprintDistributionEntry are plain data holders.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Helpers
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
''' <summary>
''' One board row per epic. RefreshData sets its values once, and the next rebuild replaces the
''' whole row instead of updating it.
''' </summary>
Public Class EpicSummary
    Inherits ObservableObject

    Private _epic As Epic
    Private _totalPoints As Integer
    Private _completedPoints As Integer
    Private _itemCount As Integer
    ''' <summary>
    ''' Stays 0 when there is no positive velocity or no points remain.
    ''' </summary>
    Private _forecastedSprintsRemaining As Double

    Public Property Epic As Epic
        Get
            Return _epic
        End Get
        Set(value As Epic)
            SetProperty(_epic, value)
        End Set
    End Property

    Public Property TotalPoints As Integer
        Get
            Return _totalPoints
        End Get
        Set(value As Integer)
            SetProperty(_totalPoints, value)
        End Set
    End Property

    Public Property CompletedPoints As Integer
        Get
            Return _completedPoints
        End Get
        Set(value As Integer)
            SetProperty(_completedPoints, value)
        End Set
    End Property

    Public Property ItemCount As Integer
        Get
            Return _itemCount
        End Get
        Set(value As Integer)
            SetProperty(_itemCount, value)
        End Set
    End Property

    Public Property ForecastedSprintsRemaining As Double
        Get
            Return _forecastedSprintsRemaining
        End Get
        Set(value As Double)
            SetProperty(_forecastedSprintsRemaining, value)
        End Set
    End Property

    ''' <summary>
    ''' Computed on each read and raises no change notification of its own. Bindings see new values
    ''' because RefreshData creates new summaries instead of changing existing ones.
    ''' </summary>
    Public ReadOnly Property ProgressPercentage As Double
        Get
            ' An epic with no estimated child items reports 0 here, which avoids a 0/0 division
            ' that would give NaN.
            If _totalPoints = 0 Then Return 0
            ' For example, 13 of 20 points completed gives 13 / 20 * 100 = 65.
            Return CDbl(_completedPoints) / CDbl(_totalPoints) * 100.0
        End Get
    End Property
End Class

Public Class EpicBoardViewModel
    Inherits ViewModelBase

#Region "Fields"
    Private ReadOnly _projectService As ISprintProjectService
    Private ReadOnly _dialogService As ISprintDialogService
    Private ReadOnly _metricsService As IMetricsService

    ''' <summary>
    ''' RefreshData and ApplyFilters change these two collections in place, so bound views keep the
    ''' same collection objects.
    ''' </summary>
    Private _allEpics As ObservableCollection(Of EpicSummary)
    ''' <summary>
    ''' Holds the same EpicSummary instances as _allEpics, as an ordered subset.
    ''' </summary>
    Private _filteredEpics As ObservableCollection(Of EpicSummary)
    Private _selectedEpic As EpicSummary
    Private _searchText As String = String.Empty
    ''' <summary>
    ''' Nothing means no status filter is applied.
    ''' </summary>
    Private _filterStatus As EpicStatus? = Nothing
    Private _isBoardView As Boolean = True
    Private _averageVelocity As Double
#End Region

    Public Sub New(projectService As ISprintProjectService,
                   dialogService As ISprintDialogService,
                   metricsService As IMetricsService)
        _projectService = projectService
        _dialogService = dialogService
        _metricsService = metricsService
        _allEpics = New ObservableCollection(Of EpicSummary)()
        _filteredEpics = New ObservableCollection(Of EpicSummary)()

        ' Both events trigger a full rebuild of every summary from the current project.
        ListenTo(_projectService, "ProjectLoaded", Sub(s, e) RefreshData())
        ListenTo(_projectService, "DirtyStateChanged", Sub(s, e) RefreshData())

        ' Fills the board immediately in case a project is already loaded.
        RefreshData()
    End Sub

#Region "Properties"
    Public Property AllEpics As ObservableCollection(Of EpicSummary)
        Get
            Return _allEpics
        End Get
        Set(value As ObservableCollection(Of EpicSummary))
            SetProperty(_allEpics, value)
        End Set
    End Property

    Public Property FilteredEpics As ObservableCollection(Of EpicSummary)
        Get
            Return _filteredEpics
        End Get
        Set(value As ObservableCollection(Of EpicSummary))
            SetProperty(_filteredEpics, value)
        End Set
    End Property

    Public Property SelectedEpic As EpicSummary
        Get
            Return _selectedEpic
        End Get
        Set(value As EpicSummary)
            SetProperty(_selectedEpic, value)
        End Set
    End Property

    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' The filter reruns only when SetProperty reports that the value actually changed.
            If SetProperty(_searchText, value) Then
                ApplyFilters()
            End If
        End Set
    End Property

    Public Property FilterStatus As EpicStatus?
        Get
            Return _filterStatus
        End Get
        Set(value As EpicStatus?)
            If SetProperty(_filterStatus, value) Then
                ApplyFilters()
            End If
        End Set
    End Property

    Public Property IsBoardView As Boolean
        Get
            Return _isBoardView
        End Get
        Set(value As Boolean)
            SetProperty(_isBoardView, value)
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
#End Region

#Region "Commands"
    Private _addEpicCommand As RelayCommand
    Public ReadOnly Property AddEpicCommand As RelayCommand
        Get
            If _addEpicCommand Is Nothing Then
                ' Created on first access and then cached. CanExecute requires a loaded project
                ' because OnAddEpic adds the new epic to CurrentProject.Epics.
                _addEpicCommand = New RelayCommand(Sub(param) OnAddEpic(),
                    Function(param) _projectService.IsProjectLoaded)
            End If
            Return _addEpicCommand
        End Get
    End Property

    Private _editEpicCommand As RelayCommand
    Public ReadOnly Property EditEpicCommand As RelayCommand
        Get
            If _editEpicCommand Is Nothing Then
                ' CanExecute checks only for a non-null parameter. The handler silently ignores
                ' anything that is not an EpicSummary.
                _editEpicCommand = New RelayCommand(Sub(param) OnEditEpic(param),
                    Function(param) param IsNot Nothing)
            End If
            Return _editEpicCommand
        End Get
    End Property

    Private _deleteEpicCommand As RelayCommand
    Public ReadOnly Property DeleteEpicCommand As RelayCommand
        Get
            If _deleteEpicCommand Is Nothing Then
                _deleteEpicCommand = New RelayCommand(Sub(param) OnDeleteEpic(param),
                    Function(param) param IsNot Nothing)
            End If
            Return _deleteEpicCommand
        End Get
    End Property

    Private _changeViewCommand As RelayCommand
    Public ReadOnly Property ChangeViewCommand As RelayCommand
        Get
            If _changeViewCommand Is Nothing Then
                ' No CanExecute predicate is supplied. Each execution flips the IsBoardView flag.
                _changeViewCommand = New RelayCommand(Sub(param) IsBoardView = Not IsBoardView, Nothing)
            End If
            Return _changeViewCommand
        End Get
    End Property
#End Region

#Region "Command Handlers"
    Private Sub OnAddEpic()
        Dim newEpic As New Epic()
        ' The editor fills in the new Epic, and the epic joins the project only when the dialog
        ' returns True.
        If _dialogService.ShowEpicEditor(newEpic, _projectService.CurrentProject) Then
            _projectService.CurrentProject.Epics.Add(newEpic)
            _projectService.MarkDirty()
            RefreshData()
        End If
    End Sub

    Private Sub OnEditEpic(param As Object)
        Dim summary As EpicSummary = TryCast(param, EpicSummary)
        If summary Is Nothing Then Return

        ' summary.Epic is the same object that is held in project.Epics, so the editor works on
        ' the project's epic directly. A True result marks the project dirty and rebuilds the
        ' board so the totals reflect the edits.
        If _dialogService.ShowEpicEditor(summary.Epic, _projectService.CurrentProject) Then
            _projectService.MarkDirty()
            RefreshData()
        End If
    End Sub

    Private Sub OnDeleteEpic(param As Object)
        Dim summary As EpicSummary = TryCast(param, EpicSummary)
        If summary Is Nothing Then Return

        If _dialogService.ShowConfirmation("Delete Epic",
                                           $"Delete epic '{summary.Epic.Name}'? Child items will have their epic cleared.") Then
            ' Clear epic reference from child items
            For Each item In _projectService.CurrentProject.Backlog.Where(Function(b) b.EpicId.HasValue AndAlso b.EpicId.Value = summary.Epic.Id)
                item.EpicId = Nothing
            Next

            ' Child items are detached first, so no backlog item keeps an EpicId that points at
            ' the removed epic.
            _projectService.CurrentProject.Epics.Remove(summary.Epic)
            _projectService.MarkDirty()
            RefreshData()
        End If
    End Sub
#End Region

#Region "Refresh"
    Private Sub RefreshData()
        ' Both lists are cleared before the loaded check, so an unloaded project leaves an empty
        ' board instead of stale rows.
        _allEpics.Clear()
        _filteredEpics.Clear()

        If Not _projectService.IsProjectLoaded Then Return

        Dim project = _projectService.CurrentProject
        ' Must be set before the loop, because the forecast below reads _averageVelocity.
        AverageVelocity = _metricsService.CalculateAverageVelocity(project.Sprints, 5)

        For Each currentEpic In project.Epics
            ' Children are matched by EpicId. Backlog items without an EpicId belong to no epic.
            Dim childItems = project.Backlog.Where(Function(b) b.EpicId.HasValue AndAlso b.EpicId.Value = currentEpic.Id).ToList()
            ' Unestimated items still count toward ItemCount but add nothing to the point totals.
            Dim total = childItems.Where(Function(b) b.StoryPoints.HasValue).Sum(Function(b) b.StoryPoints.Value)
            ' Only items with Done status count as completed points.
            Dim completed = childItems.Where(Function(b) b.Status = SprintItemStatus.Done AndAlso b.StoryPoints.HasValue).Sum(Function(b) b.StoryPoints.Value)
            Dim remaining = total - completed
            Dim sprintsRemaining As Double = 0
            ' The guard avoids dividing by zero velocity and gives finished epics 0. For example,
            ' 20 total and 8 completed at a velocity of 6 gives 12 / 6 = 2.0 sprints.
            If _averageVelocity > 0 AndAlso remaining > 0 Then
                sprintsRemaining = remaining / _averageVelocity
            End If

            _allEpics.Add(New EpicSummary With {
                .Epic = currentEpic,
                .TotalPoints = total,
                .CompletedPoints = completed,
                .ItemCount = childItems.Count,
                .ForecastedSprintsRemaining = sprintsRemaining
            })
        Next

        ' Reapplies the current search and status filters to the freshly built list.
        ApplyFilters()
    End Sub

    ''' <summary>
    ''' Rebuilds the filtered list from _allEpics without reading the project. The search and status
    ''' conditions must both pass for an epic to be kept.
    ''' </summary>
    Private Sub ApplyFilters()
        _filteredEpics.Clear()

        For Each summary In _allEpics
            Dim include = True

            If Not String.IsNullOrWhiteSpace(_searchText) Then
                ' A case-insensitive substring match on either Name or Description keeps the epic.
                ' A blank or whitespace-only search keeps every epic.
                If summary.Epic.Name.IndexOf(_searchText, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                   summary.Epic.Description.IndexOf(_searchText, StringComparison.OrdinalIgnoreCase) < 0 Then
                    include = False
                End If
            End If

            ' When a status filter is set, only epics with exactly that status pass.
            If _filterStatus.HasValue AndAlso summary.Epic.Status <> _filterStatus.Value Then
                include = False
            End If

            If include Then _filteredEpics.Add(summary)
        Next
    End Sub
#End Region
End Class

''' <summary>
''' Plain data holder pairing an item status with a count.
''' </summary>
Public Class StatusBreakdown
    Public Property Status As SprintItemStatus
    Public Property Count As Integer
End Class

''' <summary>
''' Plain data holder pairing a sprint name with an item count.
''' </summary>
Public Class SprintDistributionEntry
    Public Property SprintName As String
    Public Property ItemCount As Integer
End Class
End Namespace
