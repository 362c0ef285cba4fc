' Drives a sprint board for the service's active sprint, with one column per project board column
' and each column filled with the sprint's backlog items whose status matches it. RefreshBoard
' rebuilds the columns and announces every sprint figure; it runs at construction and on the
' service's load, sprint-start and sprint-completion events. RefreshColumns keeps the columns and
' only refills their items. It runs after a filter change, an edit, a move or a block, and every
' such change first calls MarkDirty on the service. All columns share this view model's three item
' commands and the same ordered column list.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Planner.Models.Enums
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
Public Class SprintBoardViewModel
    Inherits ViewModelBase

    ' ========== FIELDS ==========
    Private ReadOnly _projectService As ISprintProjectService
    Private ReadOnly _dialogService As ISprintDialogService

    ''' <summary>
    ''' Cleared and refilled in place by RefreshBoard, so bound views keep one collection instance
    ''' unless the Columns setter swaps it.
    ''' </summary>
    Private _columns As New ObservableCollection(Of SprintBoardColumnViewModel)
    Private _filterAssignee As Guid? = Nothing
    Private _filterItemType As BacklogItemType? = Nothing
    Private _filterEpic As Guid? = Nothing
    Private _filterPriority As TaskPriority? = Nothing
    ''' <summary>
    ''' ClearFilters resets to this same default.
    ''' </summary>
    Private _swimlaneSetting As String = "None"

    ''' <summary>
    ''' Created on first read of the matching command property and cached, so every column receives
    ''' the same instances.
    ''' </summary>
    Private _editItemCommand As RelayCommand
    Private _moveItemToColumnCommand As RelayCommand
    Private _blockItemCommand As RelayCommand
    Private _clearFiltersCommand As RelayCommand

    ' ========== CONSTRUCTOR ==========
    Public Sub New(projectService As ISprintProjectService, dialogService As ISprintDialogService)
        _projectService = projectService
        _dialogService = dialogService

        ' Listen for events
        ListenTo(Of ISprintProjectService)(_projectService, NameOf(ISprintProjectService.ProjectLoaded),
            Sub(s, e) RefreshBoard())
        ListenTo(Of ISprintProjectService)(_projectService, NameOf(ISprintProjectService.SprintStarted),
            Sub(s, e) RefreshBoard())
        ListenTo(Of ISprintProjectService)(_projectService, NameOf(ISprintProjectService.SprintCompleted),
            Sub(s, e) RefreshBoard())

        ' Initial load
        If _projectService.IsProjectLoaded Then
            RefreshBoard()
        End If
    End Sub

    ' ========== PROPERTIES ==========
    Public ReadOnly Property ActiveSprint As Sprint
        Get
            ' Read through to the service on every access, so each notification reports the
            ' service's current sprint.
            Return _projectService.ActiveSprint
        End Get
    End Property

    Public ReadOnly Property HasActiveSprint As Boolean
        Get
            Return ActiveSprint IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property SprintGoal As String
        Get
            Return If(ActiveSprint Is Nothing, String.Empty, ActiveSprint.Goal)
        End Get
    End Property

    Public ReadOnly Property DaysRemaining As Integer
        Get
            If ActiveSprint Is Nothing Then Return 0
            ' A sprint already past its end reports 0 rather than a negative count; an end date of
            ' today also gives 0.
            If ActiveSprint.EndDate < Date.Today Then Return 0
            ' EndDate three days ahead gives 3. CInt rounds any fraction left by a time-of-day
            ' part on EndDate, with halves going to the even number.
            Return CInt((ActiveSprint.EndDate - Date.Today).TotalDays)
        End Get
    End Property

    Public ReadOnly Property CommittedPoints As Integer
        Get
            Return If(ActiveSprint Is Nothing, 0, ActiveSprint.CommittedPoints)
        End Get
    End Property

    Public ReadOnly Property CompletedPoints As Integer
        Get
            ' Computed live from the backlog, unlike CommittedPoints, which is read from the
            ' sprint. Only Done items with points count, so Done items of 3 and 5 plus an
            ' unestimated one give 8.
            If ActiveSprint Is Nothing OrElse Not _projectService.IsProjectLoaded Then Return 0
            Return _projectService.CurrentProject.Backlog _
                .Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = ActiveSprint.Id AndAlso b.Status = SprintItemStatus.Done AndAlso b.StoryPoints.HasValue) _
                .Sum(Function(b) b.StoryPoints.GetValueOrDefault())
        End Get
    End Property

    Public ReadOnly Property AverageVelocity As Double
        Get
            If Not _projectService.IsProjectLoaded Then Return 0
            ' Uses at most the five most recently ended completed sprints. Past figures of 20, 30
            ' and 25 average to 25.
            Dim pastSprints = _projectService.CurrentProject.Sprints _
                .Where(Function(s) s.Status = SprintStatus.Completed) _
                .OrderByDescending(Function(s) s.EndDate) _
                .Take(5) _
                .ToList()
            ' Average would throw on an empty list, so no completed sprints gives 0.
            If pastSprints.Count = 0 Then Return 0
            Return pastSprints.Average(Function(s) s.CompletedPoints)
        End Get
    End Property

    Public Property SwimlaneSetting As String
        Get
            Return _swimlaneSetting
        End Get
        Set(value As String)
            SetProperty(_swimlaneSetting, value, NameOf(SwimlaneSetting))
        End Set
    End Property

    Public Property Columns As ObservableCollection(Of SprintBoardColumnViewModel)
        Get
            Return _columns
        End Get
        Set(value As ObservableCollection(Of SprintBoardColumnViewModel))
            SetProperty(_columns, value, NameOf(Columns))
        End Set
    End Property

    Public Property FilterAssignee As Guid?
        Get
            Return _filterAssignee
        End Get
        Set(value As Guid?)
            ' Refiltering runs only when SetProperty reports a changed value; this holds for all
            ' four filters.
            If SetProperty(_filterAssignee, value, NameOf(FilterAssignee)) Then
                RefreshColumns()
            End If
        End Set
    End Property

    Public Property FilterItemType As BacklogItemType?
        Get
            Return _filterItemType
        End Get
        Set(value As BacklogItemType?)
            If SetProperty(_filterItemType, value, NameOf(FilterItemType)) Then
                RefreshColumns()
            End If
        End Set
    End Property

    Public Property FilterEpic As Guid?
        Get
            Return _filterEpic
        End Get
        Set(value As Guid?)
            If SetProperty(_filterEpic, value, NameOf(FilterEpic)) Then
                RefreshColumns()
            End If
        End Set
    End Property

    Public Property FilterPriority As TaskPriority?
        Get
            Return _filterPriority
        End Get
        Set(value As TaskPriority?)
            If SetProperty(_filterPriority, value, NameOf(FilterPriority)) Then
                RefreshColumns()
            End If
        End Set
    End Property

    Public ReadOnly Property AvailableTeamMembers As ObservableCollection(Of TeamMember)
        Get
            ' With no project loaded, each read returns a new empty collection.
            Return If(_projectService.IsProjectLoaded, _projectService.CurrentProject.TeamMembers, New ObservableCollection(Of TeamMember))
        End Get
    End Property

    Public ReadOnly Property AvailableEpics As ObservableCollection(Of Epic)
        Get
            Return If(_projectService.IsProjectLoaded, _projectService.CurrentProject.Epics, New ObservableCollection(Of Epic))
        End Get
    End Property

    ' ========== COMMANDS ==========
    Public ReadOnly Property EditItemCommand As RelayCommand
        Get
            ' CanExecute only requires a non-null parameter; EditItem does its own type check.
            If _editItemCommand Is Nothing Then
                _editItemCommand = New RelayCommand(
                    Sub(param) EditItem(param),
                    Function(param) param IsNot Nothing)
            End If
            Return _editItemCommand
        End Get
    End Property

    Public ReadOnly Property MoveItemToColumnCommand As RelayCommand
        Get
            If _moveItemToColumnCommand Is Nothing Then
                _moveItemToColumnCommand = New RelayCommand(
                    Sub(param) MoveItemToColumn(param),
                    Function(param) param IsNot Nothing)
            End If
            Return _moveItemToColumnCommand
        End Get
    End Property

    Public ReadOnly Property BlockItemCommand As RelayCommand
        Get
            If _blockItemCommand Is Nothing Then
                _blockItemCommand = New RelayCommand(
                    Sub(param) BlockItem(param),
                    Function(param) param IsNot Nothing)
            End If
            Return _blockItemCommand
        End Get
    End Property

    Public ReadOnly Property ClearFiltersCommand As RelayCommand
        Get
            If _clearFiltersCommand Is Nothing Then
                ' With no CanExecute predicate passed, clearing filters is not gated on any state.
                _clearFiltersCommand = New RelayCommand(
                    Sub(param) ClearFilters(), Nothing)
            End If
            Return _clearFiltersCommand
        End Get
    End Property

    ' ========== PRIVATE METHODS ==========
    Private Sub RefreshBoard()
        ' Rebuild columns
        _columns.Clear()
        ' The columns were already cleared above, so with no project or no active sprint the board
        ' ends empty.
        If Not _projectService.IsProjectLoaded OrElse ActiveSprint Is Nothing Then
            ' An empty name announces every property, so the sprint figures clear as well.
            OnPropertyChanged(String.Empty)
            Return
        End If

        ' Columns appear in SortOrder. Each column view model also receives the full ordered list
        ' alongside the shared commands.
        Dim orderedColumns = _projectService.CurrentProject.BoardColumns.OrderBy(Function(c) c.SortOrder).ToList()
        For Each col In orderedColumns
            _columns.Add(New SprintBoardColumnViewModel(col, EditItemCommand, MoveItemToColumnCommand, BlockItemCommand, orderedColumns))
        Next

        ' Must follow the loop, because RefreshColumns fills only columns already present in
        ' _columns.
        RefreshColumns()

        ' These getters compute from the service on read, so they are announced by name to make
        ' bindings re-read them.
        OnPropertyChanged(NameOf(ActiveSprint))
        OnPropertyChanged(NameOf(HasActiveSprint))
        OnPropertyChanged(NameOf(SprintGoal))
        OnPropertyChanged(NameOf(DaysRemaining))
        OnPropertyChanged(NameOf(CommittedPoints))
        OnPropertyChanged(NameOf(CompletedPoints))
        OnPropertyChanged(NameOf(AverageVelocity))
        OnPropertyChanged(NameOf(AvailableTeamMembers))
        OnPropertyChanged(NameOf(AvailableEpics))
    End Sub

    Private Sub RefreshColumns()
        ' Reload items for all columns
        If ActiveSprint Is Nothing OrElse Not _projectService.IsProjectLoaded Then Return

        ' A deferred query; each filter below wraps it in another Where, so active filters combine
        ' with AND.
        Dim items = _projectService.CurrentProject.Backlog _
            .Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = ActiveSprint.Id)

        ' Apply filters
        If _filterAssignee.HasValue Then
            ' When an assignee filter is set, unassigned items are excluded. The epic filter does
            ' the same for items with no epic.
            items = items.Where(Function(b) b.AssigneeId.HasValue AndAlso b.AssigneeId.Value = _filterAssignee.Value)
        End If
        If _filterItemType.HasValue Then
            items = items.Where(Function(b) b.ItemType = _filterItemType.Value)
        End If
        If _filterEpic.HasValue Then
            items = items.Where(Function(b) b.EpicId.HasValue AndAlso b.EpicId.Value = _filterEpic.Value)
        End If
        If _filterPriority.HasValue Then
            items = items.Where(Function(b) b.Priority = _filterPriority.Value)
        End If

        ' Materialized once so the per-column queries below scan a list instead of re-running the
        ' whole filter chain for every column.
        Dim filteredItems = items.ToList()

        For Each columnVM In _columns
            columnVM.Items.Clear()
            ' An item appears in every column whose MappedStatus equals its status, and in none if
            ' no column maps that status. Within a column, items follow their own SortOrder.
            Dim columnItems = filteredItems.Where(Function(b) b.Status = columnVM.MappedStatus).OrderBy(Function(b) b.SortOrder)
            For Each item In columnItems
                columnVM.Items.Add(item)
            Next
            ' Counts are refreshed only after the column's items are fully replaced.
            columnVM.RefreshCounts()
        Next

        ' Any move into or out of Done, or any filter change, goes through here, and
        ' CompletedPoints depends on item status.
        OnPropertyChanged(NameOf(CompletedPoints))
    End Sub

    Private Sub EditItem(param As Object)
        Dim item = TryCast(param, BacklogItem)
        ' The item is marked dirty and the board refilled only when the editor returns True;
        ' otherwise nothing changes here.
        If item IsNot Nothing AndAlso _dialogService.ShowBacklogItemEditor(item, _projectService.CurrentProject) Then
            _projectService.MarkDirty()
            RefreshColumns()
        End If
    End Sub

    ''' <summary>
    ''' Moves a backlog item to the column matching a Kanban status.
    ''' Updates date stamps: CompletedDate on Done, StartedDate on InProgress (if unset).
    ''' </summary>
    Public Sub MoveItemToStatus(backlogItem As BacklogItem, targetStatus As SprintItemStatus)
        If backlogItem Is Nothing Then Return
        ' Blocked is handled by BlockItem, which sets the reason and leaves both date stamps
        ' untouched.
        If targetStatus = SprintItemStatus.Blocked Then
            BlockItem(backlogItem)
            Return
        End If

        ' Moving an item out of Done erases its CompletedDate, and moving it back in stamps today
        ' again.
        If targetStatus = SprintItemStatus.Done Then
            backlogItem.CompletedDate = Date.Today
        Else
            backlogItem.CompletedDate = Nothing
        End If
        ' StartedDate is set only on the first move to InProgress and is never cleared by a later
        ' move.
        If targetStatus = SprintItemStatus.InProgress AndAlso Not backlogItem.StartedDate.HasValue Then
            backlogItem.StartedDate = Date.Today
        End If

        backlogItem.Status = targetStatus
        _projectService.MarkDirty()
        RefreshColumns()
    End Sub

    Private Sub MoveItemToColumn(param As Object)
        ' Called with parameter as array (BacklogItem, SprintItemStatus)
        Dim args = TryCast(param, Object())
        If args IsNot Nothing AndAlso args.Length >= 2 Then
            Dim item = TryCast(args(0), BacklogItem)
            ' CInt throws if args(1) cannot convert to an Integer.
            Dim targetStatus As SprintItemStatus = CType(CInt(args(1)), SprintItemStatus)
            If item IsNot Nothing Then
                MoveItemToStatus(item, targetStatus)
            End If
        End If
    End Sub

    Private Sub BlockItem(param As Object)
        Dim item = TryCast(param, BacklogItem)
        If item IsNot Nothing Then
            ' Overwrites any existing BlockedReason with the fixed text and leaves the item's
            ' dates as they are.
            item.Status = SprintItemStatus.Blocked
            item.BlockedReason = "Blocked"
            _projectService.MarkDirty()
            RefreshColumns()
        End If
    End Sub

    Private Sub ClearFilters()
        ' Writing the fields directly bypasses the setters, so the items are refilled once at the
        ' end instead of once per filter; each property is then announced by hand.
        _filterAssignee = Nothing
        _filterItemType = Nothing
        _filterEpic = Nothing
        _filterPriority = Nothing
        _swimlaneSetting = "None"
        OnPropertyChanged(NameOf(FilterAssignee))
        OnPropertyChanged(NameOf(FilterItemType))
        OnPropertyChanged(NameOf(FilterEpic))
        OnPropertyChanged(NameOf(FilterPriority))
        OnPropertyChanged(NameOf(SwimlaneSetting))
        RefreshColumns()
    End Sub
End Class
End Namespace
