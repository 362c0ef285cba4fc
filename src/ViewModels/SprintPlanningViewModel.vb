' Keeps a sprint-planning screen in step with the loaded project: it mirrors the project's sprints
' into AllSprints and, for the selected sprint, fills two panels (unassigned backlog items,
' filtered by search text, and the items assigned to that sprint) plus capacity and velocity
' figures. The constructor wires the project service's load, start and completion notifications to
' RefreshAll, which rebuilds the sprint list, recomputes velocities, keeps or picks a selection
' and re-announces the guard flags. A selection change calls RefreshPanels. Each command runs a
' private method that asks the dialog service for confirmation or edits, calls the project
' service, calls MarkDirty and then refreshes.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
Public Class SprintPlanningViewModel
    Inherits ViewModelBase

    Private ReadOnly _projectService As ISprintProjectService
    Private ReadOnly _dialogService As ISprintDialogService
    ''' <summary>
    ''' May be Nothing; only CompleteSprint uses it, and it checks for Nothing before navigating.
    ''' </summary>
    Private ReadOnly _navigationService As ISprintNavigationService

    Public Sub New(projectService As ISprintProjectService, dialogService As ISprintDialogService, Optional navigationService As ISprintNavigationService = Nothing)
        _projectService = projectService
        _dialogService = dialogService
        _navigationService = navigationService

        ' Each named member of the service is tied to RefreshAll, so a project load, a sprint
        ' start or a sprint completion rebuilds the lists.
        ListenTo(Of ISprintProjectService)(_projectService, NameOf(_projectService.ProjectLoaded), Sub(s, e) RefreshAll())
        ListenTo(Of ISprintProjectService)(_projectService, NameOf(_projectService.SprintStarted), Sub(s, e) RefreshAll())
        ListenTo(Of ISprintProjectService)(_projectService, NameOf(_projectService.SprintCompleted), Sub(s, e) RefreshAll())

        ' A project that was already loaded before this view model existed gets no later load
        ' notification, so the lists are filled here at once.
        If _projectService.IsProjectLoaded Then RefreshAll()
    End Sub

#Region "Properties"

    Private _allSprints As New ObservableCollection(Of Sprint)()
    Public Property AllSprints As ObservableCollection(Of Sprint)
        Get
            Return _allSprints
        End Get
        Set(value As ObservableCollection(Of Sprint))
            SetProperty(_allSprints, value)
        End Set
    End Property

    Private _selectedSprint As Sprint
    Public Property SelectedSprint As Sprint
        Get
            Return _selectedSprint
        End Get
        Set(value As Sprint)
            ' Panels and flags are rebuilt only when the stored sprint actually changes, because
            ' all of them are derived from _selectedSprint.
            If SetProperty(_selectedSprint, value) Then
                RefreshPanels()
                OnPropertyChanged(NameOf(HasSelectedSprint))
                OnPropertyChanged(NameOf(CanStartSprint))
                OnPropertyChanged(NameOf(CanCompleteSprint))
                OnPropertyChanged(NameOf(CanCancelSprint))
                OnPropertyChanged(NameOf(CanEditSprint))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The sprint that is currently active (via the project service).
    ''' </summary>
    Public ReadOnly Property ActiveSprint As Sprint
        Get
            Return _projectService.ActiveSprint
        End Get
    End Property

    Public ReadOnly Property HasSelectedSprint As Boolean
        Get
            Return _selectedSprint IsNot Nothing
        End Get
    End Property

    ' ── Sprint Backlog Panels ─────────────────────────────────────────────

    Private _productBacklogItems As New ObservableCollection(Of BacklogItem)()
    Public Property ProductBacklogItems As ObservableCollection(Of BacklogItem)
        Get
            Return _productBacklogItems
        End Get
        Set(value As ObservableCollection(Of BacklogItem))
            SetProperty(_productBacklogItems, value)
        End Set
    End Property

    Private _sprintBacklogItems As New ObservableCollection(Of BacklogItem)()
    Public Property SprintBacklogItems As ObservableCollection(Of BacklogItem)
        Get
            Return _sprintBacklogItems
        End Get
        Set(value As ObservableCollection(Of BacklogItem))
            SetProperty(_sprintBacklogItems, value)
        End Set
    End Property

    Private _backlogSearchText As String = String.Empty
    Public Property BacklogSearchText As String
        Get
            Return _backlogSearchText
        End Get
        Set(value As String)
            ' Only the product backlog depends on the search text, so the sprint backlog is left
            ' as it is.
            If SetProperty(_backlogSearchText, value) Then
                RefreshProductBacklog()
            End If
        End Set
    End Property

    ' ── Capacity / Velocity ───────────────────────────────────────────────

    Public ReadOnly Property SprintCapacity As Double
        Get
            ' Gives 0 when nothing is selected, so bindings always get a number.
            Return If(_selectedSprint Is Nothing, 0, _selectedSprint.PlannedCapacity)
        End Get
    End Property

    Public ReadOnly Property CommittedPoints As Integer
        Get
            ' Items without story points add nothing; points 3, 5 and none give 8. The value is
            ' computed on each read, so RefreshPanels announces it after the sprint backlog is
            ' refilled.
            Return _sprintBacklogItems.Where(Function(b) b.StoryPoints.HasValue).Sum(Function(b) b.StoryPoints.GetValueOrDefault())
        End Get
    End Property

    Public ReadOnly Property IsOverCapacity As Boolean
        Get
            ' Measures committed points against average velocity, not planned capacity. With no
            ' completed sprints the average is 0 and the flag stays False. Velocities 10 and 14
            ' average 12, so 13 committed points set it.
            Return CommittedPoints > AverageVelocity AndAlso AverageVelocity > 0
        End Get
    End Property

    ''' <summary>
    ''' Holds CompletedPoints of up to five completed sprints, newest end date first;
    ''' CalculateVelocities replaces it.
    ''' </summary>
    Private _last5SprintVelocities As New List(Of Integer)()
    Public ReadOnly Property Last5SprintVelocities As List(Of Integer)
        Get
            Return _last5SprintVelocities
        End Get
    End Property

    Public ReadOnly Property AverageVelocity As Double
        Get
            If _last5SprintVelocities Is Nothing OrElse _last5SprintVelocities.Count = 0 Then Return 0
            ' Averaging Integers gives a Double; 8, 10 and 13 give about 10.33.
            Return _last5SprintVelocities.Average()
        End Get
    End Property

    ' ── Sprint State Guards ───────────────────────────────────────────────

    Public ReadOnly Property CanStartSprint As Boolean
        Get
            ' Only a sprint still in Planning can start, and only while the project has no active
            ' sprint, so at most one sprint runs at a time.
            Return _selectedSprint IsNot Nothing AndAlso
                   _selectedSprint.Status = SprintStatus.Planning AndAlso
                   _projectService.ActiveSprint Is Nothing
        End Get
    End Property

    Public ReadOnly Property CanCompleteSprint As Boolean
        Get
            Return _selectedSprint IsNot Nothing AndAlso
                   _selectedSprint.Status = SprintStatus.Active
        End Get
    End Property

    ''' <summary>
    ''' A sprint can be cancelled while planning or running, but not once it is completed.
    ''' </summary>
    Public ReadOnly Property CanCancelSprint As Boolean
        Get
            Return _selectedSprint IsNot Nothing AndAlso
                   (_selectedSprint.Status = SprintStatus.Planning OrElse _selectedSprint.Status = SprintStatus.Active)
        End Get
    End Property

    Public ReadOnly Property CanEditSprint As Boolean
        Get
            Return _selectedSprint IsNot Nothing AndAlso
                   _selectedSprint.Status = SprintStatus.Planning
        End Get
    End Property

#End Region

#Region "Commands"

    Private _createSprintCommand As RelayCommand
    Public ReadOnly Property CreateSprintCommand As RelayCommand
        Get
            ' Each command is built on first read and then reused; its CanExecute predicate reads
            ' the current state on every call.
            If _createSprintCommand Is Nothing Then _createSprintCommand = New RelayCommand(Sub(param) CreateSprint(), Function(param) _projectService.IsProjectLoaded)
            Return _createSprintCommand
        End Get
    End Property

    Private _editSprintCommand As RelayCommand
    Public ReadOnly Property EditSprintCommand As RelayCommand
        Get
            If _editSprintCommand Is Nothing Then _editSprintCommand = New RelayCommand(Sub(param) EditSprint(), Function(param) CanEditSprint)
            Return _editSprintCommand
        End Get
    End Property

    Private _deleteSprintCommand As RelayCommand
    Public ReadOnly Property DeleteSprintCommand As RelayCommand
        Get
            ' Only planning sprints can be deleted, the same condition as CanEditSprint.
            If _deleteSprintCommand Is Nothing Then _deleteSprintCommand = New RelayCommand(Sub(param) DeleteSprint(), Function(param) _selectedSprint IsNot Nothing AndAlso _selectedSprint.Status = SprintStatus.Planning)
            Return _deleteSprintCommand
        End Get
    End Property

    Private _assignToSprintCommand As RelayCommand
    Public ReadOnly Property AssignToSprintCommand As RelayCommand
        Get
            ' The parameter is the backlog item passed from the view; a target sprint must also be
            ' selected.
            If _assignToSprintCommand Is Nothing Then _assignToSprintCommand = New RelayCommand(Sub(param) AssignToSprint(param), Function(param) _selectedSprint IsNot Nothing AndAlso param IsNot Nothing)
            Return _assignToSprintCommand
        End Get
    End Property

    Private _removeFromSprintCommand As RelayCommand
    Public ReadOnly Property RemoveFromSprintCommand As RelayCommand
        Get
            ' Removing needs no selected sprint, because the item only has its sprint link
            ' cleared.
            If _removeFromSprintCommand Is Nothing Then _removeFromSprintCommand = New RelayCommand(Sub(param) RemoveFromSprint(param), Function(param) param IsNot Nothing)
            Return _removeFromSprintCommand
        End Get
    End Property

    Private _startSprintCommand As RelayCommand
    Public ReadOnly Property StartSprintCommand As RelayCommand
        Get
            If _startSprintCommand Is Nothing Then _startSprintCommand = New RelayCommand(Sub(param) StartSprint(), Function(param) CanStartSprint)
            Return _startSprintCommand
        End Get
    End Property

    Private _completeSprintCommand As RelayCommand
    Public ReadOnly Property CompleteSprintCommand As RelayCommand
        Get
            If _completeSprintCommand Is Nothing Then _completeSprintCommand = New RelayCommand(Sub(param) CompleteSprint(), Function(param) CanCompleteSprint)
            Return _completeSprintCommand
        End Get
    End Property

    Private _cancelSprintCommand As RelayCommand
    Public ReadOnly Property CancelSprintCommand As RelayCommand
        Get
            If _cancelSprintCommand Is Nothing Then _cancelSprintCommand = New RelayCommand(Sub(param) CancelSprint(), Function(param) CanCancelSprint)
            Return _cancelSprintCommand
        End Get
    End Property

#End Region

#Region "Methods"

    Private Sub RefreshAll()
        ' The same collection instance is cleared and refilled, so views bound to AllSprints get
        ' the change notifications instead of losing their binding.
        _allSprints.Clear()
        If _projectService.IsProjectLoaded Then
            For Each sprint In _projectService.CurrentProject.Sprints
                _allSprints.Add(sprint)
            Next
            ' Velocities are recomputed only while a project is loaded.
            CalculateVelocities()
        End If
        ' A selection is kept only while it is still listed, so a sprint of a project loaded
        ' before is dropped.
        If _selectedSprint IsNot Nothing AndAlso Not _allSprints.Contains(_selectedSprint) Then SelectedSprint = Nothing

        ' Select the active sprint by default, otherwise the first planned sprint
        If _selectedSprint Is Nothing AndAlso _allSprints.Count > 0 Then
            ' Prefer active sprint, then planning, then the last one
            SelectedSprint = _allSprints.FirstOrDefault(Function(s) s.Status = SprintStatus.Active)
            ' If no sprint is active, the first planning sprint is taken next.
            If _selectedSprint Is Nothing Then
                SelectedSprint = _allSprints.FirstOrDefault(Function(s) s.Status = SprintStatus.Planning)
            End If
            If _selectedSprint Is Nothing Then
                ' Last cannot fail here because the list was checked to be non-empty; for a list
                ' of only completed sprints this picks the last one listed.
                SelectedSprint = _allSprints.Last()
            End If
        Else
            ' When the selection is kept, or the list is empty, the setter does not fire, so the
            ' panels are rebuilt here to show changed backlog data and status.
            RefreshPanels()
        End If

        ' ActiveSprint reads straight through to the service, so it has to be announced to show a
        ' new value.
        OnPropertyChanged(NameOf(ActiveSprint))
        ' Starting, completing or cancelling changes the kept sprint's status, so its guard flags
        ' are announced again.
        OnPropertyChanged(NameOf(CanStartSprint))
        OnPropertyChanged(NameOf(CanCompleteSprint))
        OnPropertyChanged(NameOf(CanCancelSprint))
        OnPropertyChanged(NameOf(CanEditSprint))
    End Sub

    Private Sub RefreshPanels()
        RefreshProductBacklog()
        RefreshSprintBacklog()
        ' These three are computed properties, announced after both panels are refilled so they
        ' read the new items.
        OnPropertyChanged(NameOf(SprintCapacity))
        OnPropertyChanged(NameOf(CommittedPoints))
        OnPropertyChanged(NameOf(IsOverCapacity))
    End Sub

    Private Sub RefreshProductBacklog()
        _productBacklogItems.Clear()
        If _projectService.IsProjectLoaded Then
            ' The product backlog holds only items with no SprintId, in SortOrder.
            Dim items = _projectService.CurrentProject.Backlog _
                .Where(Function(b) Not b.SprintId.HasValue) _
                .OrderBy(Function(b) b.SortOrder)
            If Not String.IsNullOrWhiteSpace(_backlogSearchText) Then
                ' Both sides are lowercased, so the match ignores case: "login" finds "User Login
                ' page". Items with no title are left out while a search is active.
                Dim search = _backlogSearchText.ToLower()
                items = items.Where(Function(b) b.Title IsNot Nothing AndAlso b.Title.ToLower().Contains(search)) _
                             .OrderBy(Function(b) b.SortOrder)
            End If
            For Each item In items
                _productBacklogItems.Add(item)
            Next
        End If
    End Sub

    Private Sub RefreshSprintBacklog()
        _sprintBacklogItems.Clear()
        If _selectedSprint IsNot Nothing AndAlso _projectService.IsProjectLoaded Then
            For Each item In _projectService.CurrentProject.Backlog _
                .Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = _selectedSprint.Id) _
                .OrderBy(Function(b) b.SortOrder)
                _sprintBacklogItems.Add(item)
            Next
        End If
    End Sub

    Private Sub CalculateVelocities()
        ' A new list each time: WPF does not redraw a list it gets back by the same reference.
        _last5SprintVelocities = New List(Of Integer)()
        If _projectService.IsProjectLoaded Then
            ' Sorting by EndDate descending before Take(5) keeps the five most recently ended
            ' completed sprints, or fewer if fewer exist.
            Dim completedSprints = _projectService.CurrentProject.Sprints _
                .Where(Function(s) s.Status = SprintStatus.Completed) _
                .OrderByDescending(Function(s) s.EndDate) _
                .Take(5)

            For Each sprint In completedSprints
                _last5SprintVelocities.Add(sprint.CompletedPoints)
            Next

            ' Both are announced after the list is filled, and AverageVelocity is recomputed from
            ' it on the next read.
            OnPropertyChanged(NameOf(Last5SprintVelocities))
            OnPropertyChanged(NameOf(AverageVelocity))
        End If
    End Sub

    ' ── Sprint CRUD ────────────────────────────────────────────────────

    Private Sub CreateSprint()
        ' The next number is one above the highest SprintNumber: with sprints 1, 2 and 4 the new
        ' one is 5. With no sprints it is 1.
        Dim nextNumber As Integer = If(_projectService.CurrentProject.Sprints.Count > 0,
            _projectService.CurrentProject.Sprints.Max(Function(s) s.SprintNumber) + 1, 1)
        ' The default is a two-week sprint starting today, which the editor dialog can then
        ' change.
        Dim sprint = _projectService.CreateSprint($"Sprint {nextNumber}", String.Empty, DateTime.Today, DateTime.Today.AddDays(14))
        If sprint IsNot Nothing Then
            ' The editor works on the new sprint in place; a cancelled dialog takes the sprint
            ' back out of the project's Sprints.
            If _dialogService.ShowSprintEditor(sprint, _projectService.CurrentProject) Then
                _projectService.MarkDirty()
                RefreshAll()
                ' RefreshAll may keep the old selection, so the new sprint is selected explicitly
                ' afterwards.
                SelectedSprint = sprint
            Else
                _projectService.CurrentProject.Sprints.Remove(sprint)
            End If
        End If
    End Sub

    Private Sub EditSprint()
        If _selectedSprint Is Nothing Then Return
        ' The sprint is edited in place, so only the panels and capacity figures are refreshed.
        If _dialogService.ShowSprintEditor(_selectedSprint, _projectService.CurrentProject) Then
            _projectService.MarkDirty()
            RefreshPanels()
        End If
    End Sub

    Private Sub DeleteSprint()
        If _selectedSprint Is Nothing Then Return
        If _dialogService.ShowConfirmation("Delete Sprint",
            $"Are you sure you want to delete '{_selectedSprint.Name}'? All items will be returned to the backlog.") Then
            ' Return all items to backlog
            For Each item In _projectService.CurrentProject.Backlog _
                .Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = _selectedSprint.Id).ToList()
                ' Clearing SprintId makes the item unassigned, so it shows in the product backlog
                ' panel again. The matches were copied with ToList before this loop changes them.
                item.SprintId = Nothing
            Next
            _projectService.CurrentProject.Sprints.Remove(_selectedSprint)
            _projectService.MarkDirty()
            ' The selection is cleared before RefreshAll so a new default is picked from the
            ' remaining sprints.
            SelectedSprint = Nothing
            RefreshAll()
        End If
    End Sub

    ' ── Item Assignment ────────────────────────────────────────────────

    Private Sub AssignToSprint(param As Object)
        Dim item = TryCast(param, BacklogItem)
        If item Is Nothing OrElse _selectedSprint Is Nothing Then Return
        ' After the service moves the item, RefreshPanels moves it between the two panels and
        ' updates committed points.
        _projectService.AssignItemToSprint(item.Id, _selectedSprint.Id)
        _projectService.MarkDirty()
        RefreshPanels()
    End Sub

    Private Sub RemoveFromSprint(param As Object)
        Dim item = TryCast(param, BacklogItem)
        If item Is Nothing Then Return
        _projectService.RemoveItemFromSprint(item.Id)
        _projectService.MarkDirty()
        RefreshPanels()
    End Sub

    ' ── Sprint State Transitions ──────────────────────────────────────

    Private Sub StartSprint()
        If _selectedSprint Is Nothing Then Return
        If _dialogService.ShowConfirmation("Start Sprint",
            $"Start '{_selectedSprint.Name}'? No other sprint can be active simultaneously.") Then
            ' RefreshAll afterwards re-reads ActiveSprint and the guard flags, since the sprint's
            ' status has changed.
            _projectService.StartSprint(_selectedSprint.Id)
            _projectService.MarkDirty()
            RefreshAll()
        End If
    End Sub

    Private Sub CompleteSprint()
        If _selectedSprint Is Nothing Then Return
        ' The Id is kept before RefreshAll, which can change _selectedSprint; completion and the
        ' retrospective both use this Id.
        Dim sprintId = _selectedSprint.Id
        ' A Nothing result means the closure dialog was dismissed, and nothing changes.
        Dim result = _dialogService.ShowSprintClosure(_selectedSprint, _projectService.CurrentProject)

        If result IsNot Nothing Then
            _projectService.CompleteSprint(sprintId, result)
            _projectService.MarkDirty()
            RefreshAll()

            ' Open retrospective if requested
            If result.OpenRetrospective AndAlso _navigationService IsNot Nothing Then
                ' The retrospective opens only if it was requested, a navigation service exists
                ' and SprintLicense.EnsureLicensed returns True.
                If SprintLicense.EnsureLicensed() Then
                    _navigationService.NavigateTo(New RetrospectiveViewModel(_projectService, _dialogService, sprintId))
                End If
            End If
        End If
    End Sub

    Private Sub CancelSprint()
        If _selectedSprint Is Nothing Then Return
        If _dialogService.ShowConfirmation("Cancel Sprint",
            $"Cancel '{_selectedSprint.Name}'? All items will be returned to the backlog.") Then
            ' The service carries out the cancellation; RefreshAll then rebuilds both panels and
            ' the guard flags for the sprint's new status.
            _projectService.CancelSprint(_selectedSprint.Id)
            _projectService.MarkDirty()
            RefreshAll()
        End If
    End Sub

#End Region

End Class
End Namespace
