' Builds a dashboard summary of the loaded sprint project: active-sprint figures, a status
' breakdown, a velocity trend, team workload, overdue items, open impediments, open retro actions,
' chronic rollovers and epic progress. The constructor ties RefreshData to four project-service
' events and runs it once. After that, every load, dirty-state change, sprint start or sprint
' completion rebuilds every figure. RefreshData clears the eight observable collections in place
' and refills them, so bound views keep the same collection instances. Four lazily created
' commands open other views through the navigation service, and each is enabled only while a
' project is loaded.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
    Public Class DashboardViewModel
        Inherits ViewModelBase

#Region "Fields"
        ''' <summary>
        ''' The project service is the only data source here. It supplies the current project, the
        ''' active sprint, the loaded flag and the events that trigger a rebuild.
        ''' </summary>
        Private ReadOnly _projectService As ISprintProjectService
        Private ReadOnly _dialogService As ISprintDialogService
        ''' <summary>
        ''' Used only to compute the average velocity during a refresh.
        ''' </summary>
        Private ReadOnly _metricsService As IMetricsService
        ''' <summary>
        ''' Used only by the navigation commands to show the newly built view models.
        ''' </summary>
        Private ReadOnly _navigationService As ISprintNavigationService

        ''' <summary>
        ''' The text properties start empty so bindings show nothing before the first refresh. They
        ''' are set back to empty when a loaded project has no active sprint.
        ''' </summary>
        Private _activeSprintName As String = String.Empty
        Private _activeSprintGoal As String = String.Empty
        Private _daysRemaining As Integer
        Private _sprintProgressPercent As Double
        Private _committedPoints As Integer
        Private _completedPoints As Integer
        Private _averageVelocity As Double
        Private _openImpedimentCount As Integer
        Private _hasActiveSprint As Boolean
        ''' <summary>
        ''' These collections are created once at construction. RefreshData clears and refills these
        ''' same instances rather than assigning new ones.
        ''' </summary>
        Private _itemsByStatus As New ObservableCollection(Of StatusCount)()
        Private _teamWorkload As New ObservableCollection(Of TeamWorkloadEntry)()
        Private _overdueItems As New ObservableCollection(Of Models.BacklogItem)()
        Private _openImpediments As New ObservableCollection(Of Models.Impediment)()
        Private _openRetroActions As New ObservableCollection(Of Models.RetroItem)()
        Private _chronicRollovers As New ObservableCollection(Of Models.BacklogItem)()
        Private _epicProgressSummary As New ObservableCollection(Of EpicProgressEntry)()
        Private _velocityTrendData As New ObservableCollection(Of ChartPoint)()
#End Region

#Region "Constructor"
        ''' <summary>
        ''' The fields are assigned before ListenTo and the first RefreshData, because both the
        ''' handlers and the refresh read the services at once.
        ''' </summary>
        Public Sub New(projectService As ISprintProjectService, dialogService As ISprintDialogService, metricsService As IMetricsService, navigationService As ISprintNavigationService)
            _projectService = projectService
            _dialogService = dialogService
            _metricsService = metricsService
            _navigationService = navigationService

            ' Listen for project lifecycle events
            ListenTo(_projectService, NameOf(ISprintProjectService.ProjectLoaded), Sub(s, e) RefreshData())
            ' Any change to the project's dirty state triggers a full rebuild of every figure, not
            ' just the parts that changed.
            ListenTo(_projectService, NameOf(ISprintProjectService.DirtyStateChanged), Sub(s, e) RefreshData())
            ListenTo(_projectService, NameOf(ISprintProjectService.SprintStarted), Sub(s, e) RefreshData())
            ListenTo(_projectService, NameOf(ISprintProjectService.SprintCompleted), Sub(s, e) RefreshData())

            ' Initial load
            RefreshData()
        End Sub
#End Region

#Region "Properties - Sprint Overview"
        ''' <summary>
        ''' Each setter goes through the base SetProperty with the backing field, so RefreshData
        ''' assigns through the properties to notify bound views.
        ''' </summary>
        Public Property ActiveSprintName As String
            Get
                Return _activeSprintName
            End Get
            Set(value As String)
                SetProperty(_activeSprintName, value)
            End Set
        End Property

        Public Property ActiveSprintGoal As String
            Get
                Return _activeSprintGoal
            End Get
            Set(value As String)
                SetProperty(_activeSprintGoal, value)
            End Set
        End Property

        Public Property DaysRemaining As Integer
            Get
                Return _daysRemaining
            End Get
            Set(value As Integer)
                SetProperty(_daysRemaining, value)
            End Set
        End Property

        Public Property SprintProgressPercent As Double
            Get
                Return _sprintProgressPercent
            End Get
            Set(value As Double)
                SetProperty(_sprintProgressPercent, value)
            End Set
        End Property

        Public Property CommittedPoints As Integer
            Get
                Return _committedPoints
            End Get
            Set(value As Integer)
                SetProperty(_committedPoints, value)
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

        Public Property AverageVelocity As Double
            Get
                Return _averageVelocity
            End Get
            Set(value As Double)
                SetProperty(_averageVelocity, value)
            End Set
        End Property

        Public Property OpenImpedimentCount As Integer
            Get
                Return _openImpedimentCount
            End Get
            Set(value As Integer)
                SetProperty(_openImpedimentCount, value)
            End Set
        End Property

        ''' <summary>
        ''' This flag is written on every refresh, including the early exit taken when no project is
        ''' loaded.
        ''' </summary>
        Public Property HasActiveSprint() As Boolean
            Get
                Return _hasActiveSprint
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_hasActiveSprint, value)
            End Set
        End Property
#End Region

#Region "Properties - Collections"
        ''' <summary>
        ''' RefreshData always works on the backing field. If a different collection is assigned
        ''' here, the next refresh clears and fills that new instance instead.
        ''' </summary>
        Public Property ItemsByStatus As ObservableCollection(Of StatusCount)
            Get
                Return _itemsByStatus
            End Get
            Set(value As ObservableCollection(Of StatusCount))
                SetProperty(_itemsByStatus, value)
            End Set
        End Property

        Public Property TeamWorkload As ObservableCollection(Of TeamWorkloadEntry)
            Get
                Return _teamWorkload
            End Get
            Set(value As ObservableCollection(Of TeamWorkloadEntry))
                SetProperty(_teamWorkload, value)
            End Set
        End Property

        Public Property OverdueItems As ObservableCollection(Of Models.BacklogItem)
            Get
                Return _overdueItems
            End Get
            Set(value As ObservableCollection(Of Models.BacklogItem))
                SetProperty(_overdueItems, value)
            End Set
        End Property

        Public Property OpenImpediments As ObservableCollection(Of Models.Impediment)
            Get
                Return _openImpediments
            End Get
            Set(value As ObservableCollection(Of Models.Impediment))
                SetProperty(_openImpediments, value)
            End Set
        End Property

        Public Property OpenRetroActions As ObservableCollection(Of Models.RetroItem)
            Get
                Return _openRetroActions
            End Get
            Set(value As ObservableCollection(Of Models.RetroItem))
                SetProperty(_openRetroActions, value)
            End Set
        End Property

        Public Property ChronicRollovers As ObservableCollection(Of Models.BacklogItem)
            Get
                Return _chronicRollovers
            End Get
            Set(value As ObservableCollection(Of Models.BacklogItem))
                SetProperty(_chronicRollovers, value)
            End Set
        End Property

        Public Property EpicProgressSummary As ObservableCollection(Of EpicProgressEntry)
            Get
                Return _epicProgressSummary
            End Get
            Set(value As ObservableCollection(Of EpicProgressEntry))
                SetProperty(_epicProgressSummary, value)
            End Set
        End Property

        Public Property VelocityTrendData As ObservableCollection(Of ChartPoint)
            Get
                Return _velocityTrendData
            End Get
            Set(value As ObservableCollection(Of ChartPoint))
                SetProperty(_velocityTrendData, value)
            End Set
        End Property
#End Region

#Region "Commands"
        Private _navigateToSprintCommand As RelayCommand
        ''' <summary>
        ''' The command is built on first access and cached afterwards. Each time it runs, it
        ''' creates a fresh SprintBoardViewModel from the project and dialog services. Its
        ''' can-execute check reads IsProjectLoaded whenever it is queried.
        ''' </summary>
        Public ReadOnly Property NavigateToSprintCommand As RelayCommand
            Get
                If _navigateToSprintCommand Is Nothing Then
                    _navigateToSprintCommand = New RelayCommand(
                        Sub(param) _navigationService.NavigateTo(New SprintBoardViewModel(_projectService, _dialogService)),
                        Function(param) _projectService.IsProjectLoaded)
                End If
                Return _navigateToSprintCommand
            End Get
        End Property

        Private _navigateToBacklogCommand As RelayCommand
        ''' <summary>
        ''' Built lazily and cached like the sprint command; each run creates a new
        ''' ProductBacklogViewModel.
        ''' </summary>
        Public ReadOnly Property NavigateToBacklogCommand As RelayCommand
            Get
                If _navigateToBacklogCommand Is Nothing Then
                    _navigateToBacklogCommand = New RelayCommand(
                        Sub(param) _navigationService.NavigateTo(New ProductBacklogViewModel(_projectService, _dialogService)),
                        Function(param) _projectService.IsProjectLoaded)
                End If
                Return _navigateToBacklogCommand
            End Get
        End Property

        Private _navigateToImpedimentsCommand As RelayCommand
        ''' <summary>
        ''' Built lazily and cached; each run creates a new ImpedimentListViewModel and is allowed
        ''' only while a project is loaded.
        ''' </summary>
        Public ReadOnly Property NavigateToImpedimentsCommand As RelayCommand
            Get
                If _navigateToImpedimentsCommand Is Nothing Then
                    _navigateToImpedimentsCommand = New RelayCommand(
                        Sub(param) _navigationService.NavigateTo(New ImpedimentListViewModel(_projectService, _dialogService)),
                        Function(param) _projectService.IsProjectLoaded)
                End If
                Return _navigateToImpedimentsCommand
            End Get
        End Property

        Private _navigateToStandUpCommand As RelayCommand
        ''' <summary>
        ''' Built lazily and cached; each run creates a new StandUpViewModel from the same two
        ''' services.
        ''' </summary>
        Public ReadOnly Property NavigateToStandUpCommand As RelayCommand
            Get
                If _navigateToStandUpCommand Is Nothing Then
                    _navigateToStandUpCommand = New RelayCommand(
                        Sub(param) _navigationService.NavigateTo(New StandUpViewModel(_projectService, _dialogService)),
                        Function(param) _projectService.IsProjectLoaded)
                End If
                Return _navigateToStandUpCommand
            End Get
        End Property
#End Region

#Region "RefreshData"
        ''' <summary>
        ''' Rebuilds every dashboard figure from the current project. The collections are emptied
        ''' first, so a refresh never adds entries on top of old ones. The scalar properties are
        ''' then assigned, and the lists are refilled from the project's backlog, sprints, team
        ''' members, impediments, retrospectives and epics.
        ''' </summary>
        Private Sub RefreshData()
            ' Clear all collections
            _itemsByStatus.Clear()
            _teamWorkload.Clear()
            _overdueItems.Clear()
            _openImpediments.Clear()
            _openRetroActions.Clear()
            _chronicRollovers.Clear()
            _epicProgressSummary.Clear()
            _velocityTrendData.Clear()

            ' No project loaded — nothing to populate
            If Not _projectService.IsProjectLoaded Then
                HasActiveSprint = False
                Return
            End If

            ' Both values are read once, so every section below works from the same project and
            ' sprint snapshot.
            Dim project = _projectService.CurrentProject
            Dim activeSprint = _projectService.ActiveSprint

            ' Active sprint properties
            HasActiveSprint = activeSprint IsNot Nothing

            If activeSprint IsNot Nothing Then
                ActiveSprintName = activeSprint.Name
                ActiveSprintGoal = activeSprint.Goal
                DaysRemaining = activeSprint.DaysRemaining
                ' Committed points come from the sprint itself. Completed points are summed from
                ' backlog items in this sprint whose status is Done, and an item without story
                ' points counts as 0.
                CommittedPoints = activeSprint.CommittedPoints

                ' Sprint Progress
                CompletedPoints = project.Backlog _
                    .Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = activeSprint.Id AndAlso b.Status = SprintItemStatus.Done) _
                    .Sum(Function(b) If(b.StoryPoints, 0))

                ' For example, 30 completed of 40 committed gives 75. A sprint with 0 committed
                ' points shows 0 instead of dividing by zero. Nothing caps the result, so
                ' completing more than was committed yields a value above 100.
                SprintProgressPercent = If(activeSprint.CommittedPoints > 0,
                    CDbl(CompletedPoints) / CDbl(activeSprint.CommittedPoints) * 100,
                    0)

                ' Items by Status
                Dim sprintBacklogItems = project.Backlog.Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = activeSprint.Id).ToList()
                ' Groups are ordered by the status enum's underlying value. A status with no items
                ' in the sprint produces no entry, not a zero count.
                For Each statusGroup In sprintBacklogItems _
                    .GroupBy(Function(b) b.Status) _
                    .OrderBy(Function(g) g.Key)
                    _itemsByStatus.Add(New StatusCount() With {
                        .Status = statusGroup.Key,
                        .Count = statusGroup.Count()
                    })
                Next
            Else
                ' Without an active sprint, the sprint figures are cleared to empty and zero, and
                ' ItemsByStatus remains empty.
                ActiveSprintName = String.Empty
                ActiveSprintGoal = String.Empty
                DaysRemaining = 0
                CommittedPoints = 0
                CompletedPoints = 0
                SprintProgressPercent = 0
            End If

            ' Velocity
            AverageVelocity = _metricsService.CalculateAverageVelocity(project.Sprints, 5)

            ' Velocity Trend - last 5 completed sprints
            Dim recentCompleted = project.Sprints _
                .Where(Function(s) s.Status = SprintStatus.Completed) _
                .OrderBy(Function(s) s.EndDate) _
                .TakeLast(5) _
                .ToList()

            ' The average velocity above is computed whether or not a sprint is active. For the
            ' trend, completed sprints are sorted by end date and the last five are kept. With
            ' seven completed sprints, the oldest two are dropped and the rest get X values 0 to
            ' 4, oldest first, with Y taken from each sprint's completed points.
            Dim index = 0
            For Each sprint In recentCompleted
                _velocityTrendData.Add(New ChartPoint() With {
                    .X = index,
                    .Y = sprint.CompletedPoints,
                    .Label = sprint.Name
                })
                index += 1
            Next

            ' Team Workload
            For Each member In project.TeamMembers.Where(Function(m) m.IsActive)
                ' Points are summed across the whole backlog, not just the active sprint. Only
                ' unfinished, estimated items assigned to this member count. An active member with
                ' nothing assigned still gets an entry with 0 points, while inactive members get
                ' no entry.
                Dim assignedPoints = project.Backlog _
                    .Where(Function(b) b.AssigneeId.HasValue AndAlso
                                       b.AssigneeId.Value = member.Id AndAlso
                                       b.Status <> SprintItemStatus.Done AndAlso
                                       b.StoryPoints.HasValue) _
                    .Sum(Function(b) b.StoryPoints.Value)
                _teamWorkload.Add(New TeamWorkloadEntry() With {
                    .MemberName = member.FullName,
                    .AssignedPoints = assignedPoints
                })
            Next

            ' Overdue Items
            For Each item In project.Backlog.Where(Function(b) b.DueDate.HasValue AndAlso
                                                              b.DueDate.Value < Date.Today AndAlso
                                                              b.Status <> SprintItemStatus.Done)
                ' An item is overdue only if its due date is strictly before today and it is not
                ' Done. An item due today does not appear here.
                _overdueItems.Add(item)
            Next

            ' Open Impediments
            For Each impediment In project.Impediments.Where(Function(i) i.Status = ImpedimentStatus.Open OrElse
                                                                        i.Status = ImpedimentStatus.InProgress OrElse
                                                                        i.Status = ImpedimentStatus.Escalated)
                ' Open, InProgress and Escalated all count as open. Any other impediment status is
                ' left out.
                _openImpediments.Add(impediment)
            Next
            ' The count is taken after the loop, so it always equals the number of impediments
            ' just listed.
            OpenImpedimentCount = _openImpediments.Count

            ' Open Retro Action Items
            For Each retro In project.Retrospectives
                ' Unfinished action items from every retrospective are flattened into one list, in
                ' retrospective order and then item order.
                For Each action In retro.ActionItems.Where(Function(a) Not a.IsCompleted)
                    _openRetroActions.Add(action)
                Next
            Next

            ' Chronic Rollovers
            For Each item In project.Backlog.Where(Function(b) b.RolloverCount >= 2 AndAlso
                                                              b.Status <> SprintItemStatus.Done)
                ' An item counts as a chronic rollover once it has rolled over at least twice and
                ' is still not Done.
                _chronicRollovers.Add(item)
            Next

            ' Epic Progress Summary
            For Each epic In project.Epics.Where(Function(e) e.Status = EpicStatus.InProgress OrElse
                                                          e.Status = EpicStatus.Proposed)
                ' Only Proposed and InProgress epics are summarised. Both totals skip items
                ' without story points, so an epic with no estimated items gets an entry showing 0
                ' of 0.
                Dim epicBacklogItems = project.Backlog.Where(Function(b) b.EpicId.HasValue AndAlso b.EpicId.Value = epic.Id).ToList()
                Dim totalPoints = epicBacklogItems.Where(Function(b) b.StoryPoints.HasValue).Sum(Function(b) b.StoryPoints.Value)
                Dim epicCompletedPoints = epicBacklogItems.Where(Function(b) b.Status = SprintItemStatus.Done AndAlso b.StoryPoints.HasValue).Sum(Function(b) b.StoryPoints.Value)
                _epicProgressSummary.Add(New EpicProgressEntry() With {
                    .EpicName = epic.Name,
                    .TotalPoints = totalPoints,
                    .CompletedPoints = epicCompletedPoints
                })
            Next
        End Sub
#End Region

    End Class
End Namespace
