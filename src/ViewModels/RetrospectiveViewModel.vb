' Backs a sprint retrospective screen: it lists the project's active and completed sprints, and
' for the selected one it loads done backlog items, the stored retrospective, and unfinished
' action items from the latest earlier completed sprint. Choosing a sprint drives everything,
' because the SelectedSprint setter clears and refills the bound collections in place through
' LoadRetrospective. Commands add, remove, vote on and complete retro items in those collections,
' and each calls MarkDirty on the project service. Added and removed items reach the stored
' retrospective only when SaveRetrospective copies the collections into it, but votes and
' completion flags change shared item objects at once.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
    ''' <summary>
    ''' Requires a loaded project for most work; every method that touches CurrentProject is reached
    ''' only after an IsProjectLoaded check, directly or through LoadRetrospective.
    ''' </summary>
    Public Class RetrospectiveViewModel
        Inherits ViewModelBase

        Private ReadOnly _projectService As ISprintProjectService
        Private ReadOnly _dialogService As ISprintDialogService

        ''' <summary>
        ''' These collections are created once in the constructor and then only cleared and
        ''' refilled, so views bound to them keep the same instances.
        ''' </summary>
        Private _allSprints As ObservableCollection(Of Sprint)
        Private _selectedSprint As Sprint
        Private _completedItems As ObservableCollection(Of BacklogItem)
        Private _reviewNotes As String = String.Empty
        Private _wentWellItems As ObservableCollection(Of RetroItem)
        Private _toImproveItems As ObservableCollection(Of RetroItem)
        Private _actionItems As ObservableCollection(Of RetroItem)
        Private _previousRetroActions As ObservableCollection(Of RetroItem)
        ''' <summary>
        ''' Mood defaults to 3 and falls back to 3 when a sprint has no stored mood; the setter
        ''' applies no range check.
        ''' </summary>
        Private _teamMood As Integer = 3
        Private _newWentWellText As String = String.Empty
        Private _newToImproveText As String = String.Empty
        Private _newActionItemText As String = String.Empty

        Public Sub New(projectService As ISprintProjectService, dialogService As ISprintDialogService, Optional targetSprintId As Guid? = Nothing)
            _projectService = projectService
            _dialogService = dialogService

            _allSprints = New ObservableCollection(Of Sprint)()
            _wentWellItems = New ObservableCollection(Of RetroItem)()
            _toImproveItems = New ObservableCollection(Of RetroItem)()
            _actionItems = New ObservableCollection(Of RetroItem)()
            _previousRetroActions = New ObservableCollection(Of RetroItem)()
            _completedItems = New ObservableCollection(Of BacklogItem)()

            ' Rebuilds the sprint list whenever the service raises ProjectLoaded, so a project
            ' opened after this view model exists is still picked up.
            ListenTo(Of ISprintProjectService)(_projectService, "ProjectLoaded", Sub(s, e) RefreshSprints())

            ' RefreshSprints first selects the latest-ending listed sprint, which already loads
            ' its retrospective; a found target then replaces that selection and loads again,
            ' while an unknown id leaves the first sprint selected.
            If _projectService.IsProjectLoaded Then
                RefreshSprints()
                If targetSprintId.HasValue Then
                    Dim target = _allSprints.FirstOrDefault(Function(s) s.Id = targetSprintId.Value)
                    If target IsNot Nothing Then SelectedSprint = target
                End If
            End If
        End Sub

        Public Property AllSprints() As ObservableCollection(Of Sprint)
            Get
                Return _allSprints
            End Get
            Set(ByVal value As ObservableCollection(Of Sprint))
                SetProperty(_allSprints, value)
            End Set
        End Property

        Public Property SelectedSprint() As Sprint
            Get
                Return _selectedSprint
            End Get
            Set(ByVal value As Sprint)
                ' SetProperty is used as a change test here, so assigning the sprint that is
                ' already selected does not reload or discard the collections.
                If SetProperty(_selectedSprint, value) Then
                    LoadRetrospective()   ' also calls LoadPreviousRetroActions
                    OnPropertyChanged(NameOf(SprintName))
                    OnPropertyChanged(NameOf(SprintVelocity))
                    OnPropertyChanged(NameOf(SprintCommitted))
                End If
            End Set
        End Property

        Public ReadOnly Property SprintName() As String
            Get
                Return If(_selectedSprint Is Nothing, String.Empty, _selectedSprint.Name)
            End Get
        End Property

        Public ReadOnly Property SprintVelocity() As Integer
            Get
                ' Velocity and committed points read straight from the sprint, and a null
                ' selection shows zero for both.
                Return If(_selectedSprint Is Nothing, 0, _selectedSprint.CompletedPoints)
            End Get
        End Property

        Public ReadOnly Property SprintCommitted() As Integer
            Get
                Return If(_selectedSprint Is Nothing, 0, _selectedSprint.CommittedPoints)
            End Get
        End Property

        Public Property CompletedItems() As ObservableCollection(Of BacklogItem)
            Get
                Return _completedItems
            End Get
            Set(ByVal value As ObservableCollection(Of BacklogItem))
                SetProperty(_completedItems, value)
            End Set
        End Property

        ''' <summary>
        ''' Editing notes only updates this field and does not mark the project dirty; the stored
        ''' retrospective receives the text only on save.
        ''' </summary>
        Public Property ReviewNotes() As String
            Get
                Return _reviewNotes
            End Get
            Set(ByVal value As String)
                SetProperty(_reviewNotes, value)
            End Set
        End Property

        Public Property WentWellItems() As ObservableCollection(Of RetroItem)
            Get
                Return _wentWellItems
            End Get
            Set(ByVal value As ObservableCollection(Of RetroItem))
                SetProperty(_wentWellItems, value)
            End Set
        End Property

        Public Property ToImproveItems() As ObservableCollection(Of RetroItem)
            Get
                Return _toImproveItems
            End Get
            Set(ByVal value As ObservableCollection(Of RetroItem))
                SetProperty(_toImproveItems, value)
            End Set
        End Property

        Public Property ActionItems() As ObservableCollection(Of RetroItem)
            Get
                Return _actionItems
            End Get
            Set(ByVal value As ObservableCollection(Of RetroItem))
                SetProperty(_actionItems, value)
            End Set
        End Property

        Public Property PreviousRetroActions() As ObservableCollection(Of RetroItem)
            Get
                Return _previousRetroActions
            End Get
            Set(ByVal value As ObservableCollection(Of RetroItem))
                SetProperty(_previousRetroActions, value)
            End Set
        End Property

        Public Property TeamMood() As Integer
            Get
                Return _teamMood
            End Get
            Set(ByVal value As Integer)
                SetProperty(_teamMood, value)
            End Set
        End Property

        Public Property NewWentWellText() As String
            Get
                Return _newWentWellText
            End Get
            Set(ByVal value As String)
                SetProperty(_newWentWellText, value)
            End Set
        End Property

        Public Property NewToImproveText() As String
            Get
                Return _newToImproveText
            End Get
            Set(ByVal value As String)
                SetProperty(_newToImproveText, value)
            End Set
        End Property

        Public Property NewActionItemText() As String
            Get
                Return _newActionItemText
            End Get
            Set(ByVal value As String)
                SetProperty(_newActionItemText, value)
            End Set
        End Property

        Private _addWentWellCommand As RelayCommand
        Public ReadOnly Property AddWentWellCommand() As RelayCommand
            Get
                If _addWentWellCommand Is Nothing Then
                    ' Each Add command is built once, on first read, and passes its own target
                    ' list, actionable flag and a reset of its input box. CanExecute only checks
                    ' the text, so a blank entry keeps the button disabled.
                    _addWentWellCommand = New RelayCommand(Sub(param) AddRetroItem(_wentWellItems, _newWentWellText, False, Sub() NewWentWellText = String.Empty), Function(param) Not String.IsNullOrWhiteSpace(_newWentWellText))
                End If
                Return _addWentWellCommand
            End Get
        End Property

        Private _addToImproveCommand As RelayCommand
        Public ReadOnly Property AddToImproveCommand() As RelayCommand
            Get
                If _addToImproveCommand Is Nothing Then
                    _addToImproveCommand = New RelayCommand(Sub(param) AddRetroItem(_toImproveItems, _newToImproveText, False, Sub() NewToImproveText = String.Empty), Function(param) Not String.IsNullOrWhiteSpace(_newToImproveText))
                End If
                Return _addToImproveCommand
            End Get
        End Property

        Private _addActionItemCommand As RelayCommand
        Public ReadOnly Property AddActionItemCommand() As RelayCommand
            Get
                If _addActionItemCommand Is Nothing Then
                    _addActionItemCommand = New RelayCommand(Sub(param) AddRetroItem(_actionItems, _newActionItemText, True, Sub() NewActionItemText = String.Empty), Function(param) Not String.IsNullOrWhiteSpace(_newActionItemText))
                End If
                Return _addActionItemCommand
            End Get
        End Property

        Private _removeRetroItemCommand As RelayCommand
        Public ReadOnly Property RemoveRetroItemCommand() As RelayCommand
            Get
                If _removeRetroItemCommand Is Nothing Then
                    ' The remove, vote and toggle commands receive the item from the command
                    ' parameter and can run only when the view passes something non-null; their
                    ' handlers then drop anything that is not a RetroItem.
                    _removeRetroItemCommand = New RelayCommand(Sub(param) RemoveRetroItem(param), Function(param) param IsNot Nothing)
                End If
                Return _removeRetroItemCommand
            End Get
        End Property

        Private _voteOnItemCommand As RelayCommand
        Public ReadOnly Property VoteOnItemCommand() As RelayCommand
            Get
                If _voteOnItemCommand Is Nothing Then
                    _voteOnItemCommand = New RelayCommand(Sub(param) VoteOnItem(param), Function(param) param IsNot Nothing)
                End If
                Return _voteOnItemCommand
            End Get
        End Property

        Private _toggleActionCompleteCommand As RelayCommand
        Public ReadOnly Property ToggleActionCompleteCommand() As RelayCommand
            Get
                If _toggleActionCompleteCommand Is Nothing Then
                    _toggleActionCompleteCommand = New RelayCommand(Sub(param) ToggleActionComplete(param), Function(param) param IsNot Nothing)
                End If
                Return _toggleActionCompleteCommand
            End Get
        End Property

        Private _saveRetrospectiveCommand As RelayCommand
        Public ReadOnly Property SaveRetrospectiveCommand() As RelayCommand
            Get
                If _saveRetrospectiveCommand Is Nothing Then
                    ' Passing Nothing as CanExecute leaves saving always available from the view;
                    ' SaveRetrospective ignores the call when no sprint is selected or no project
                    ' is loaded.
                    _saveRetrospectiveCommand = New RelayCommand(Sub(param) SaveRetrospective(), Nothing)
                End If
                Return _saveRetrospectiveCommand
            End Get
        End Property

        Private Sub RefreshSprints()
            ' Clearing first means a refresh with no project loaded leaves an empty list but keeps
            ' the current selection and its loaded collections.
            _allSprints.Clear()
            If _projectService.IsProjectLoaded Then
                ' Only completed or active sprints are listed, newest end date first, so the
                ' automatic pick below is the sprint that ends last.
                For Each sprint As Sprint In _projectService.CurrentProject.Sprints _
                        .Where(Function(sp) sp.Status = SprintStatus.Completed OrElse sp.Status = SprintStatus.Active) _
                        .OrderByDescending(Function(sp) sp.EndDate)
                    _allSprints.Add(sprint)
                Next
                ' The first sprint is picked only when nothing is selected yet. A refresh keeps an
                ' existing selection while it is still listed, so a sprint of a project loaded
                ' before is dropped.
                If _selectedSprint IsNot Nothing AndAlso Not _allSprints.Contains(_selectedSprint) Then SelectedSprint = Nothing
                If _selectedSprint Is Nothing AndAlso _allSprints.Count > 0 Then
                    SelectedSprint = _allSprints.First()
                End If
            End If
        End Sub

        Private Sub LoadRetrospective()
            ' All five collections are emptied before the guard, so selecting nothing or losing
            ' the project shows an empty retrospective instead of stale data.
            _wentWellItems.Clear()
            _toImproveItems.Clear()
            _actionItems.Clear()
            _previousRetroActions.Clear()
            _completedItems.Clear()

            If _selectedSprint Is Nothing OrElse Not _projectService.IsProjectLoaded Then Return

            ' Load completed items for display
            For Each item As BacklogItem In _projectService.CurrentProject.Backlog _
                    .Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = _selectedSprint.Id AndAlso b.Status = SprintItemStatus.Done)
                _completedItems.Add(item)
            Next

            ' Load existing retrospective data for this sprint
            Dim retro As SprintRetrospective = _projectService.CurrentProject.Retrospectives _
                    .FirstOrDefault(Function(r) r.SprintId = _selectedSprint.Id)

            ' The items added below are the same RetroItem objects held by the stored
            ' retrospective, since RetroItem is a reference type; only the lists are new, so adds
            ' and removes stay local until save.
            If retro IsNot Nothing Then
                ' Setting through the properties, not the fields, raises change notification so
                ' the notes box and mood control refresh.
                ReviewNotes = If(retro.Notes, String.Empty)
                TeamMood = If(retro.TeamMood, 3)
                If retro.WentWell IsNot Nothing Then
                    For Each item As RetroItem In retro.WentWell
                        _wentWellItems.Add(item)
                    Next
                End If
                If retro.ToImprove IsNot Nothing Then
                    For Each item As RetroItem In retro.ToImprove
                        _toImproveItems.Add(item)
                    Next
                End If
                If retro.ActionItems IsNot Nothing Then
                    For Each item As RetroItem In retro.ActionItems
                        _actionItems.Add(item)
                    Next
                End If
            Else
                ' With no stored retrospective the notes and mood reset to their defaults; nothing
                ' is added to the project until SaveRetrospective runs.
                ReviewNotes = String.Empty
                TeamMood = 3
            End If

            ' Runs last, after LoadRetrospective has already checked that a project is loaded,
            ' because this method reads CurrentProject without its own check.
            LoadPreviousRetroActions()
        End Sub

        ' Loads unfinished action items from the most recent prior completed sprint retro
        Private Sub LoadPreviousRetroActions()
            _previousRetroActions.Clear()
            ' Only a completed sprint can supply actions, and it must have ended strictly before
            ' the selected sprint starts. For example, if completed sprints ended on day 10 and
            ' day 20 and the selected sprint starts on day 21, Take(1) leaves only the day-20
            ' sprint. A sprint ending on day 21 would not qualify.
            If _selectedSprint Is Nothing Then Return

            ' Find completed sprints that ended before the selected sprint started, starting with the most recent
            Dim previousCompletedSprints As IEnumerable(Of Sprint) = _projectService.CurrentProject.Sprints _
                   .Where(Function(s) s.Status = SprintStatus.Completed AndAlso s.EndDate < _selectedSprint.StartDate) _
                   .OrderByDescending(Function(s) s.EndDate) _
                   .Take(1)

            For Each previousSprint In previousCompletedSprints

                Dim retrospective As SprintRetrospective = _projectService.CurrentProject.Retrospectives _
                    .FirstOrDefault(Function(r) r.SprintId = previousSprint.Id)

                ' If that one sprint has no stored retrospective or no action list, nothing is
                ' shown; the search does not move on to an older sprint.
                If retrospective IsNot Nothing AndAlso retrospective.ActionItems IsNot Nothing Then
                    ' Add only uncompleted action items
                    For Each actionItem In retrospective.ActionItems.Where(Function(a) Not a.IsCompleted)
                        ' These are the earlier retrospective's own items, so toggling one here
                        ' completes it in that retrospective. It stays in this list until the
                        ' sprint is loaded again.
                        _previousRetroActions.Add(actionItem)
                    Next
                End If
            Next
        End Sub

        Private Sub AddRetroItem(collection As ObservableCollection(Of RetroItem), text As String, isActionable As Boolean, clearAction As Action)
            ' This repeats the CanExecute test so a direct call with blank text adds nothing and
            ' leaves the input and dirty flag as they were.
            If String.IsNullOrWhiteSpace(text) Then Return
            ' New items start with no votes and not completed; only the action-item command passes
            ' true for IsActionable.
            collection.Add(New RetroItem With {.Text = text, .Votes = 0, .IsActionable = isActionable, .IsCompleted = False})
            ' The reset goes through the property setter so the bound input box clears, which also
            ' makes the command's CanExecute false again.
            If clearAction IsNot Nothing Then clearAction.Invoke()
            _projectService.MarkDirty()
        End Sub

        ''' <summary>
        ''' Tries all three lists because the parameter does not say which one holds the item;
        ''' Remove on a list without it does nothing. Items in PreviousRetroActions are never
        ''' removed here.
        ''' </summary>
        Private Sub RemoveRetroItem(param As Object)
            Dim item As RetroItem = TryCast(param, RetroItem)
            If item Is Nothing Then Return
            _wentWellItems.Remove(item)
            _toImproveItems.Remove(item)
            _actionItems.Remove(item)
            _projectService.MarkDirty()
        End Sub

        Private Sub VoteOnItem(param As Object)
            Dim item As RetroItem = TryCast(param, RetroItem)
            If item Is Nothing Then Return
            ' Votes only ever go up by one per call; the count lives on the shared item, so it
            ' reaches the stored retrospective without a save.
            item.Votes += 1
            _projectService.MarkDirty()
        End Sub

        Private Sub ToggleActionComplete(param As Object)
            Dim item As RetroItem = TryCast(param, RetroItem)
            If item Is Nothing Then Return
            ' Flips rather than sets the flag, so invoking the command twice on the same item
            ' restores its original state.
            item.IsCompleted = Not item.IsCompleted
            _projectService.MarkDirty()
        End Sub

        ' Saves the retrospective if the project is loaded.
        Private Sub SaveRetrospective()
            If _selectedSprint Is Nothing OrElse Not _projectService.IsProjectLoaded Then Return
            Dim retro As SprintRetrospective = _projectService.CurrentProject.Retrospectives _
                    .FirstOrDefault(Function(r) r.SprintId = _selectedSprint.Id)
            ' The first save for a sprint creates its retrospective stamped with today's date;
            ' later saves keep that date and overwrite the rest.
            If retro Is Nothing Then
                retro = New SprintRetrospective With {.SprintId = _selectedSprint.Id, .Date = DateTime.Today}
                _projectService.CurrentProject.Retrospectives.Add(retro)
            End If
            retro.Notes = _reviewNotes
            retro.TeamMood = _teamMood
            ' Each list is copied into a new collection, so later adds and removes in the view do
            ' not alter the saved lists until the next save, although the item objects themselves
            ' stay shared.
            retro.WentWell = New ObservableCollection(Of RetroItem)(_wentWellItems)
            retro.ToImprove = New ObservableCollection(Of RetroItem)(_toImproveItems)
            retro.ActionItems = New ObservableCollection(Of RetroItem)(_actionItems)
            _projectService.MarkDirty()
        End Sub
    End Class
End Namespace
