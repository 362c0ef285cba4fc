' Keeps a copy of the loaded project's backlog in AllItems and rebuilds FilteredItems from it
' whenever a search, filter, sort or refinement setting changes, or after an add, edit, delete or
' bulk change. RefreshItems reloads the copy from the project service, once at construction if a
' project is already loaded and again on each ProjectLoaded event. Commands send edits through the
' dialog service, write the change to the project's Backlog or item, call MarkDirty and then
' re-run ApplyFilters so the visible list matches the data. The methods clear and refill both
' collections in place rather than creating new ones.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
    Public Class ProductBacklogViewModel
        Inherits ViewModelBase

#Region "Fields"

        Private ReadOnly _projectService As ISprintProjectService
        Private ReadOnly _dialogService As ISprintDialogService
        ''' <summary>
        ''' Separate copy of the project's Backlog, so AddItem and DeleteItem must change both this
        ''' list and the project's list to keep them in step.
        ''' </summary>
        Private _allItems As ObservableCollection(Of BacklogItem)
        ''' <summary>
        ''' Output of ApplyFilters, rebuilt from _allItems on every call.
        ''' </summary>
        Private _filteredItems As ObservableCollection(Of BacklogItem)
        Private _selectedItem As BacklogItem
        Private _searchText As String = String.Empty
        ''' <summary>
        ''' Each nullable filter is inactive while Nothing; when several hold values, an item must
        ''' match all of them.
        ''' </summary>
        Private _filterType As BacklogItemType?
        Private _filterStatus As SprintItemStatus?
        Private _filterPriority As Phantom_Planner.Models.Enums.TaskPriority?
        Private _filterEpicId As Guid?
        Private _filterAssigneeId As Guid?
        Private _filterSprintId As Guid?
        ''' <summary>
        ''' Both Nothing and an empty string turn the tag filter off.
        ''' </summary>
        Private _filterTag As String = Nothing
        ''' <summary>
        ''' Matched against fixed names in ApplyFilters; any name that no case matches falls back to
        ''' ordering by SortOrder.
        ''' </summary>
        Private _sortBy As String = "SortOrder"
        ''' <summary>
        ''' Stored and announced through GroupBy, but ApplyFilters does not read it.
        ''' </summary>
        Private _groupBy As String = "None"
        ''' <summary>
        ''' When True, ApplyFilters keeps only items that lack story points or acceptance criteria.
        ''' </summary>
        Private _isRefinementMode As Boolean

#End Region

#Region "Constructor"

        Public Sub New(projectService As ISprintProjectService, dialogService As ISprintDialogService)
            _projectService = projectService
            _dialogService = dialogService

            _allItems = New ObservableCollection(Of BacklogItem)()
            _filteredItems = New ObservableCollection(Of BacklogItem)()

            ' Subscribe only to project loaded event
            ListenTo(Of ISprintProjectService)(_projectService, NameOf(ISprintProjectService.ProjectLoaded),
                New EventHandler(Of EventArgs)(Sub(s, e) RefreshItems()))

            ' The handler only catches later loads, so a project that was loaded before this view
            ' model was built is copied in here.
            If _projectService.IsProjectLoaded Then RefreshItems()
        End Sub

#End Region

#Region "Properties"

        Public Property AllItems As ObservableCollection(Of BacklogItem)
            Get
                Return _allItems
            End Get
            Set(value As ObservableCollection(Of BacklogItem))
                ' Replacing the collection changes the list ApplyFilters reads from, but does not
                ' run ApplyFilters itself.
                SetProperty(_allItems, value, NameOf(AllItems))
            End Set
        End Property

        Public Property FilteredItems As ObservableCollection(Of BacklogItem)
            Get
                Return _filteredItems
            End Get
            Set(value As ObservableCollection(Of BacklogItem))
                SetProperty(_filteredItems, value, NameOf(FilteredItems))
            End Set
        End Property

        Public Property SelectedItem As BacklogItem
            Get
                Return _selectedItem
            End Get
            Set(value As BacklogItem)
                SetProperty(_selectedItem, value, NameOf(SelectedItem))
            End Set
        End Property

        ' Search
        Public Property SearchText As String
            Get
                Return _searchText
            End Get
            Set(value As String)
                ' ApplyFilters runs only when SetProperty reports a changed value, so setting the
                ' same text again does not rebuild the list; the filter setters below follow the
                ' same pattern.
                If SetProperty(_searchText, value, NameOf(SearchText)) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        ' Type filter
        Public Property FilterType As BacklogItemType?
            Get
                Return _filterType
            End Get
            Set(value As BacklogItemType?)
                If SetProperty(_filterType, value, NameOf(FilterType)) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        ' Status filter
        Public Property FilterStatus As SprintItemStatus?
            Get
                Return _filterStatus
            End Get
            Set(value As SprintItemStatus?)
                If SetProperty(_filterStatus, value, NameOf(FilterStatus)) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        ' Priority filter
        Public Property FilterPriority As Phantom_Planner.Models.Enums.TaskPriority?
            Get
                Return _filterPriority
            End Get
            Set(value As Phantom_Planner.Models.Enums.TaskPriority?)
                If SetProperty(_filterPriority, value, NameOf(FilterPriority)) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        ' Epic filter
        Public Property FilterEpicId As Guid?
            Get
                Return _filterEpicId
            End Get
            Set(value As Guid?)
                If SetProperty(_filterEpicId, value, NameOf(FilterEpicId)) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        ' Assignee filter
        Public Property FilterAssigneeId As Guid?
            Get
                Return _filterAssigneeId
            End Get
            Set(value As Guid?)
                If SetProperty(_filterAssigneeId, value, NameOf(FilterAssigneeId)) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        ' Sprint filter
        Public Property FilterSprintId As Guid?
            Get
                Return _filterSprintId
            End Get
            Set(value As Guid?)
                If SetProperty(_filterSprintId, value, NameOf(FilterSprintId)) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        ' Tag filter
        Public Property FilterTag As String
            Get
                Return _filterTag
            End Get
            Set(value As String)
                If SetProperty(_filterTag, value, NameOf(FilterTag)) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        ' Sort options
        Public Property SortBy As String
            Get
                Return _sortBy
            End Get
            Set(value As String)
                If SetProperty(_sortBy, value, NameOf(SortBy)) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        ' Group options
        Public Property GroupBy As String
            Get
                Return _groupBy
            End Get
            Set(value As String)
                ' Unlike the other options, changing the grouping does not call ApplyFilters.
                SetProperty(_groupBy, value, NameOf(GroupBy))
            End Set
        End Property


        Public Property IsRefinementMode As Boolean
            Get
                Return _isRefinementMode
            End Get
            Set(value As Boolean)
                If SetProperty(_isRefinementMode, value, NameOf(IsRefinementMode)) Then ApplyFilters()
            End Set
        End Property

        ''' <summary>
        ''' Returns the project's own collection when a project is loaded, otherwise a new empty one
        ''' on each read; RefreshItems raises a change for this and the two properties below so
        ''' bindings read them again after a load.
        ''' </summary>
        Public ReadOnly Property AvailableEpics As ObservableCollection(Of Epic)
            Get
                If _projectService.IsProjectLoaded Then
                    Return _projectService.CurrentProject.Epics
                End If
                Return New ObservableCollection(Of Epic)()
            End Get
        End Property

        Public ReadOnly Property AvailableTeamMembers As ObservableCollection(Of TeamMember)
            Get
                If _projectService.IsProjectLoaded Then
                    Return _projectService.CurrentProject.TeamMembers
                End If
                Return New ObservableCollection(Of TeamMember)()
            End Get
        End Property

        Public ReadOnly Property AvailableSprints As ObservableCollection(Of Sprint)
            Get
                If _projectService.IsProjectLoaded Then
                    Return _projectService.CurrentProject.Sprints
                End If
                Return New ObservableCollection(Of Sprint)()
            End Get
        End Property

#End Region

#Region "Commands"

        Private _addItemCommand As RelayCommand
        Public ReadOnly Property AddItemCommand As RelayCommand
            Get
                If _addItemCommand Is Nothing Then
                    ' Enabled only with a loaded project, because AddItem reads CurrentProject and
                    ' writes to its Backlog.
                    _addItemCommand = New RelayCommand(
                        Sub(param) AddItem(param),
                        Function(param) _projectService.IsProjectLoaded
                    )
                End If
                Return _addItemCommand
            End Get
        End Property

        Private _editItemCommand As RelayCommand
        Public ReadOnly Property EditItemCommand As RelayCommand
            Get
                If _editItemCommand Is Nothing Then
                    ' Enabled when the caller passes an item or something is selected, matching
                    ' the fallback in EditItem.
                    _editItemCommand = New RelayCommand(
                        Sub(param) EditItem(param),
                        Function(param) param IsNot Nothing OrElse _selectedItem IsNot Nothing
                    )
                End If
                Return _editItemCommand
            End Get
        End Property

        Private _deleteItemCommand As RelayCommand
        Public ReadOnly Property DeleteItemCommand As RelayCommand
            Get
                If _deleteItemCommand Is Nothing Then
                    ' The parameter is ignored; deletion always acts on SelectedItem.
                    _deleteItemCommand = New RelayCommand(
                        Sub(param) DeleteItem(),
                        Function(param) _selectedItem IsNot Nothing
                    )
                End If
                Return _deleteItemCommand
            End Get
        End Property

        Private _clearFiltersCommand As RelayCommand
        Public ReadOnly Property ClearFiltersCommand As RelayCommand
            Get
                If _clearFiltersCommand Is Nothing Then
                    ' No can-execute predicate is supplied for clearing filters.
                    _clearFiltersCommand = New RelayCommand(Sub(param) ClearFilters(), Nothing)
                End If
                Return _clearFiltersCommand
            End Get
        End Property

        Private _bulkAssignToSprintCommand As RelayCommand
        Public ReadOnly Property BulkAssignToSprintCommand As RelayCommand
            Get
                If _bulkAssignToSprintCommand Is Nothing Then
                    ' Like the two commands below, this acts on SelectedItem only; the parameter
                    ' carries the target sprint, priority or epic.
                    _bulkAssignToSprintCommand = New RelayCommand(
                        Sub(param) BulkAssignToSprint(param),
                        Function(param) _selectedItem IsNot Nothing
                    )
                End If
                Return _bulkAssignToSprintCommand
            End Get
        End Property

        Private _bulkChangePriorityCommand As RelayCommand
        Public ReadOnly Property BulkChangePriorityCommand As RelayCommand
            Get
                If _bulkChangePriorityCommand Is Nothing Then
                    _bulkChangePriorityCommand = New RelayCommand(
                        Sub(param) BulkChangePriority(param),
                        Function(param) _selectedItem IsNot Nothing
                    )
                End If
                Return _bulkChangePriorityCommand
            End Get
        End Property

        Private _bulkMoveToEpicCommand As RelayCommand
        Public ReadOnly Property BulkMoveToEpicCommand As RelayCommand
            Get
                If _bulkMoveToEpicCommand Is Nothing Then
                    _bulkMoveToEpicCommand = New RelayCommand(
                        Sub(param) BulkMoveToEpic(param),
                        Function(param) _selectedItem IsNot Nothing
                    )
                End If
                Return _bulkMoveToEpicCommand
            End Get
        End Property

#End Region

#Region "Methods"

        Private Sub RefreshItems()
            ' Clearing first makes a reload replace the old project's items; with no project
            ' loaded the list simply stays empty.
            _allItems.Clear()
            If _projectService.IsProjectLoaded Then
                For Each item In _projectService.CurrentProject.Backlog
                    _allItems.Add(item)
                Next
            End If
            ' Filters are re-applied before the Available lists are announced, so the visible
            ' items match the new project's data.
            ApplyFilters()
            OnPropertyChanged(NameOf(AvailableEpics))
            OnPropertyChanged(NameOf(AvailableTeamMembers))
            OnPropertyChanged(NameOf(AvailableSprints))
        End Sub

        Private Sub ApplyFilters()
            ' The output is rebuilt from scratch. The query below is only composed step by step
            ' and is not run until the final For Each loop.
            _filteredItems.Clear()

            Dim filtered As IEnumerable(Of BacklogItem) = _allItems.AsEnumerable()

            ' Apply search
            If Not String.IsNullOrWhiteSpace(_searchText) Then
                ' Both sides are lowered, so the search ignores case: "Login" matches a title
                ' "user login page" or a description containing "LOGIN".
                Dim searchLower = _searchText.ToLower()
                filtered = filtered.Where(Function(i) (i.Title IsNot Nothing AndAlso i.Title.ToLower().Contains(searchLower)) OrElse
                    (i.Description IsNot Nothing AndAlso i.Description.ToLower().Contains(searchLower)))
            End If

            ' Apply type filter
            If _filterType.HasValue Then
                filtered = filtered.Where(Function(i) i.ItemType = _filterType.Value)
            End If

            ' Apply status filter
            If _filterStatus.HasValue Then
                filtered = filtered.Where(Function(i) i.Status = _filterStatus.Value)
            End If

            ' Apply priority filter
            If _filterPriority.HasValue Then
                filtered = filtered.Where(Function(i) i.Priority = _filterPriority.Value)
            End If

            ' Apply epic filter
            If _filterEpicId.HasValue Then
                ' When an epic filter is set, items with no epic are excluded; the assignee and
                ' sprint filters below treat missing ids the same way.
                filtered = filtered.Where(Function(i) i.EpicId.HasValue AndAlso i.EpicId.Value = _filterEpicId.Value)
            End If

            ' Apply assignee filter
            If _filterAssigneeId.HasValue Then
                filtered = filtered.Where(Function(i) i.AssigneeId.HasValue AndAlso i.AssigneeId.Value = _filterAssigneeId.Value)
            End If

            ' Apply sprint filter
            If _filterSprintId.HasValue Then
                filtered = filtered.Where(Function(i) i.SprintId.HasValue AndAlso i.SprintId.Value = _filterSprintId.Value)
            End If

            ' Apply tag filter
            If Not String.IsNullOrEmpty(_filterTag) Then
                ' An item must have a Tags collection that contains the filter tag; items with
                ' Tags set to Nothing are dropped.
                filtered = filtered.Where(Function(i) i.Tags IsNot Nothing AndAlso i.Tags.Contains(_filterTag))
            End If

            ' Apply refinement mode filter
            If _isRefinementMode Then
                ' Keeps items that still need refinement. For example, an item with 5 points and 2
                ' criteria is dropped, while one with 3 points and an empty criteria list, or one
                ' with no points at all, is kept.
                filtered = filtered.Where(Function(i) Not i.StoryPoints.HasValue OrElse
                    i.AcceptanceCriteria Is Nothing OrElse
                    i.AcceptanceCriteria.Count = 0)
            End If

            ' Apply sorting
            Select Case _sortBy
                Case "Priority"
                    ' Highest priority first; items with equal priority keep their manual
                    ' SortOrder.
                    filtered = filtered.OrderByDescending(Function(i) i.Priority).ThenBy(Function(i) i.SortOrder)
                Case "Title"
                    filtered = filtered.OrderBy(Function(i) i.Title)
                Case "StoryPoints"
                    ' Largest estimate first; items without points sort as 0, so they fall among
                    ' or after the zero-point items.
                    filtered = filtered.OrderByDescending(Function(i) i.StoryPoints.GetValueOrDefault())
                Case "DueDate"
                    ' Items with no due date are treated as DateTime.MaxValue and therefore sort
                    ' after every dated item.
                    filtered = filtered.OrderBy(Function(i) If(i.DueDate, DateTime.MaxValue))
                Case "Status"
                    filtered = filtered.OrderBy(Function(i) i.Status)
                Case "CreatedDate"
                    filtered = filtered.OrderByDescending(Function(i) i.CreatedDate)
                Case Else
                    ' Covers "SortOrder" and any unrecognised SortBy value.
                    filtered = filtered.OrderBy(Function(i) i.SortOrder)
            End Select

            ' Add to collection
            For Each item In filtered
                _filteredItems.Add(item)
            Next
        End Sub

        Private Sub AddItem(param As Object)
            Dim itemType As BacklogItemType = BacklogItemType.UserStory
            ' When parsing fails, TryParse sets itemType to the enum's zero value, so the
            ' UserStory default only holds when param is Nothing.
            If param IsNot Nothing Then [Enum].TryParse(param.ToString(), itemType)

            Dim newItem As New BacklogItem() With {
                .Title = "New " & itemType.ToString(),
                .ItemType = itemType,
                .Status = SprintItemStatus.Backlog,
                .Priority = CType(0, Phantom_Planner.Models.Enums.TaskPriority),
                .CreatedDate = DateTime.Now,
                .SortOrder = _allItems.Count
            }

            ' The editor receives the project as context. If it returns False, nothing is added
            ' and the draft item is discarded.
            Dim success As Boolean = _dialogService.ShowBacklogItemEditor(newItem, _projectService.CurrentProject)
            If success Then
                ' The item goes into both the project Backlog and the local copy, since _allItems
                ' is not refreshed from the project here.
                _projectService.CurrentProject.Backlog.Add(newItem)
                _allItems.Add(newItem)
                _projectService.MarkDirty()

                ApplyFilters()
            End If
        End Sub

        Private Sub EditItem(param As Object)
            ' A BacklogItem passed as the parameter takes precedence; any other parameter falls
            ' back to the current selection.
            Dim itemToEdit = If(TypeOf param Is BacklogItem, CType(param, BacklogItem), _selectedItem)
            If itemToEdit Is Nothing Then Return

            ' The editor changes the item in place, so after a confirmed edit the list is
            ' re-filtered because its fields may no longer match the filters or sort order.
            Dim success = _dialogService.ShowBacklogItemEditor(itemToEdit, _projectService.CurrentProject)

            If success Then
                _projectService.MarkDirty()
                ApplyFilters()
            End If
        End Sub

        Private Sub DeleteItem()
            If _selectedItem Is Nothing Then Return

            If _dialogService.ShowConfirmation("Delete Item", $"Are you sure you want to delete '{_selectedItem.Title}'?") Then
                ' The item is removed from both lists before the selection is cleared, because
                ' both removals read _selectedItem.
                _projectService.CurrentProject.Backlog.Remove(_selectedItem)
                _allItems.Remove(_selectedItem)
                _projectService.MarkDirty()
                ' Set through the property so the change is announced and the selection-based
                ' commands see no selection.
                SelectedItem = Nothing

                ApplyFilters()
            End If
        End Sub

        Private Sub ClearFilters()
            ' Fields are written directly, because going through the setters would run
            ' ApplyFilters once per changed setting. After that, each change is announced and the
            ' list is rebuilt once. GroupBy is left unchanged.
            _searchText = String.Empty
            _filterType = Nothing
            _filterStatus = Nothing
            _filterPriority = Nothing
            _filterEpicId = Nothing
            _filterAssigneeId = Nothing
            _filterSprintId = Nothing
            _filterTag = Nothing
            _isRefinementMode = False
            _sortBy = "SortOrder"

            OnPropertyChanged(NameOf(SearchText))
            OnPropertyChanged(NameOf(FilterType))
            OnPropertyChanged(NameOf(FilterStatus))
            OnPropertyChanged(NameOf(FilterPriority))
            OnPropertyChanged(NameOf(FilterEpicId))
            OnPropertyChanged(NameOf(FilterAssigneeId))
            OnPropertyChanged(NameOf(FilterSprintId))
            OnPropertyChanged(NameOf(FilterTag))
            OnPropertyChanged(NameOf(IsRefinementMode))
            OnPropertyChanged(NameOf(SortBy))

            ApplyFilters()
        End Sub

        Private Sub BulkAssignToSprint(param As Object)
            If _selectedItem Is Nothing OrElse param Is Nothing Then Return

            ' The parameter must be a boxed Guid; CType unboxes it directly.
            Dim sprintId As Guid = CType(param, Guid)
            ' The project service performs the assignment by item and sprint id. This view model
            ' only marks the project dirty and re-filters, which matters when a sprint filter is
            ' active.
            _projectService.AssignItemToSprint(_selectedItem.Id, sprintId)
            _projectService.MarkDirty()

            ApplyFilters()
        End Sub

        Private Sub BulkChangePriority(param As Object)
            If _selectedItem Is Nothing OrElse param Is Nothing Then Return

            Dim priority As Phantom_Planner.Models.Enums.TaskPriority
            ' An unparseable parameter leaves the item unchanged and skips MarkDirty.
            If Not [Enum].TryParse(param.ToString(), priority) Then Return

            ' The selected item is changed directly; ApplyFilters then re-applies the priority
            ' filter and sort against the new value.
            _selectedItem.Priority = priority
            _projectService.MarkDirty()
            ApplyFilters()
        End Sub

        Private Sub BulkMoveToEpic(param As Object)
            If _selectedItem Is Nothing OrElse param Is Nothing Then Return

            ' Like BulkAssignToSprint, the parameter must be a boxed Guid. The item's epic is
            ' overwritten and the list re-filtered, so an item moved out of a filtered epic
            ' disappears from view.
            _selectedItem.EpicId = CType(param, Guid)
            _projectService.MarkDirty()
            ApplyFilters()
        End Sub

#End Region
    End Class
End Namespace
