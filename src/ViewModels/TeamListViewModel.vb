' Presents a project's team members as grid rows with per-member workload figures, a filtered and
' sorted view, and add, edit and delete actions. RefreshMembers rebuilds every row from the loaded
' project through BuildRow, and it runs at construction and on each ProjectLoaded event.
' ApplyFilters then copies the matching rows into the displayed collection. The search, role and
' active-only setters each rerun the filter when their value changes. After each add, edit or
' delete, the project is marked dirty and the affected summary totals are re-announced, because
' those totals are computed on read and have no backing fields.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels

    ''' <summary>
    ''' ViewModel for the Team Member List grid in the Team View.
    ''' Handles filtering, selection, and CRUD operations on team members.
    ''' </summary>
    Public Class TeamListViewModel
        Inherits ViewModelBase

        Private ReadOnly _projectService As ISprintProjectService
        Private ReadOnly _dialogService As ISprintDialogService
        ''' <summary>
        ''' Holds one row for each team member in the current project, whatever the filters are set
        ''' to. The summary totals are computed from this collection.
        ''' </summary>
        Private _allMembers As ObservableCollection(Of TeamMemberRow)
        ''' <summary>
        ''' Holds the subset of rows shown in the grid. It is refilled in place, so bindings to this
        ''' instance keep working.
        ''' </summary>
        Private _filteredMembers As ObservableCollection(Of TeamMemberRow)
        Private _selectedMember As TeamMemberRow
        Private _searchText As String = String.Empty
        ''' <summary>
        ''' When this has no value, rows of every role pass the filter.
        ''' </summary>
        Private _filterRole As TeamRole? = Nothing
        ''' <summary>
        ''' Defaults to True, so inactive members are hidden until the user changes this filter.
        ''' </summary>
        Private _filterActiveOnly As Boolean = True

        Private _addMemberCommand As RelayCommand
        Private _editMemberCommand As RelayCommand
        Private _deleteMemberCommand As RelayCommand
        Private _clearFiltersCommand As RelayCommand

        Public Sub New(projectService As ISprintProjectService, dialogService As ISprintDialogService)
            _projectService = projectService
            _dialogService = dialogService

            _allMembers = New ObservableCollection(Of TeamMemberRow)()
            _filteredMembers = New ObservableCollection(Of TeamMemberRow)()

            ' Respond to project events
            ListenTo(_projectService, "ProjectLoaded",
                New EventHandler(Of EventArgs)(Sub(s, e) RefreshMembers()))

            ' A project that was loaded before this view model was created raises no ProjectLoaded
            ' event here, so the rows are built directly.
            If _projectService.IsProjectLoaded Then
                RefreshMembers()
            End If
        End Sub

#Region "Properties"

        Public Property AllMembers As ObservableCollection(Of TeamMemberRow)
            Get
                Return _allMembers
            End Get
            Set(value As ObservableCollection(Of TeamMemberRow))
                SetProperty(_allMembers, value, NameOf(AllMembers))
            End Set
        End Property

        Public Property FilteredMembers As ObservableCollection(Of TeamMemberRow)
            Get
                Return _filteredMembers
            End Get
            Set(value As ObservableCollection(Of TeamMemberRow))
                SetProperty(_filteredMembers, value, NameOf(FilteredMembers))
            End Set
        End Property

        Public Property SelectedMember As TeamMemberRow
            Get
                Return _selectedMember
            End Get
            Set(value As TeamMemberRow)
                SetProperty(_selectedMember, value, NameOf(SelectedMember))
            End Set
        End Property

        Public Property SearchText As String
            Get
                Return _searchText
            End Get
            Set(value As String)
                If SetProperty(_searchText, value, NameOf(SearchText)) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        Public Property FilterRole As TeamRole?
            Get
                Return _filterRole
            End Get
            Set(value As TeamRole?)
                If SetProperty(_filterRole, value, NameOf(FilterRole)) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        Public Property FilterActiveOnly As Boolean
            Get
                Return _filterActiveOnly
            End Get
            Set(value As Boolean)
                If SetProperty(_filterActiveOnly, value, NameOf(FilterActiveOnly)) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        ''' <summary>Total team capacity in hours.</summary>
        Public ReadOnly Property TeamCapacityTotal As Double
            Get
                ' Counts only active members across all rows, ignoring the current filters. For
                ' example, active members at 40 and 30 hours plus an inactive member at 40 hours
                ' give 70.
                Return _allMembers _
                    .Where(Function(m) m.Member.IsActive) _
                    .Sum(Function(m) m.Member.DefaultCapacityHours)
            End Get
        End Property

        ''' <summary>Count of active members.</summary>
        Public ReadOnly Property ActiveMemberCount As Integer
            Get
                Return _allMembers.Where(Function(m) m.Member.IsActive).Count()
            End Get
        End Property

        ''' <summary>Total points assigned across all members.</summary>
        Public ReadOnly Property TotalAssignedPoints As Integer
            Get
                ' Includes inactive members and rows hidden by the filters.
                Return _allMembers.Sum(Function(m) m.TotalAssignedPoints)
            End Get
        End Property

#End Region

#Region "Commands"

        Public ReadOnly Property AddMemberCommand As RelayCommand
            Get
                ' Each command is created on first access and then reused, so every binding
                ' receives the same instance.
                If _addMemberCommand Is Nothing Then
                    _addMemberCommand = New RelayCommand(
                        Sub(param) AddMember(),
                        Function(param) _projectService.IsProjectLoaded)
                End If
                Return _addMemberCommand
            End Get
        End Property

        Public ReadOnly Property EditMemberCommand As RelayCommand
            Get
                If _editMemberCommand Is Nothing Then
                    _editMemberCommand = New RelayCommand(
                        Sub(param) EditMember(param),
                        Function(param) param IsNot Nothing OrElse _selectedMember IsNot Nothing)
                End If
                Return _editMemberCommand
            End Get
        End Property

        Public ReadOnly Property DeleteMemberCommand As RelayCommand
            Get
                If _deleteMemberCommand Is Nothing Then
                    _deleteMemberCommand = New RelayCommand(
                        Sub(param) DeleteMember(),
                        Function(param) _selectedMember IsNot Nothing)
                End If
                Return _deleteMemberCommand
            End Get
        End Property

        Public ReadOnly Property ClearFiltersCommand As RelayCommand
            Get
                If _clearFiltersCommand Is Nothing Then
                    ' No can-execute predicate is passed.
                    _clearFiltersCommand = New RelayCommand(Sub(param) ClearFilters(), Nothing)
                End If
                Return _clearFiltersCommand
            End Get
        End Property

#End Region

#Region "Data Operations"

        Private Sub RefreshMembers()
            ' Rows are rebuilt as new instances rather than updated, so every row's workload
            ' figures are recalculated.
            _allMembers.Clear()

            If _projectService.IsProjectLoaded Then
                For Each member In _projectService.CurrentProject.TeamMembers
                    _allMembers.Add(BuildRow(member))
                Next
            End If

            ' The totals are read-only properties with no backing fields, so bindings learn of new
            ' values only through these explicit notifications.
            ApplyFilters()
            OnPropertyChanged(NameOf(TeamCapacityTotal))
            OnPropertyChanged(NameOf(ActiveMemberCount))
            OnPropertyChanged(NameOf(TotalAssignedPoints))
        End Sub

        Private Function BuildRow(member As TeamMember) As TeamMemberRow
            Dim row = New TeamMemberRow() With {.Member = member}

            If _projectService.IsProjectLoaded Then
                ' The query is deferred, so each of the three aggregates below scans the backlog
                ' again.
                Dim assignedItems = _projectService.CurrentProject.Backlog _
                    .Where(Function(b) b.AssigneeId.HasValue AndAlso b.AssigneeId.Value = member.Id)

                ' Worked example: the member has a Done item with 5 points and 3 hours, an item
                ' with 3 points and 8 hours that is not done, and another unfinished item with no
                ' points and 2 hours. This gives ActiveItemCount 2, TotalAssignedPoints 8 (Done
                ' items still count), and PendingHours 10 (Done hours are excluded).
                row.ActiveItemCount = assignedItems.Where(Function(b) b.Status <> SprintItemStatus.Done).Count()
                row.TotalAssignedPoints = assignedItems.Where(Function(b) b.StoryPoints.HasValue) _
                    .Sum(Function(b) b.StoryPoints.GetValueOrDefault())
                row.PendingHours = assignedItems.Where(Function(b) b.Status <> SprintItemStatus.Done AndAlso b.EstimatedHours.HasValue) _
                    .Sum(Function(b) b.EstimatedHours.GetValueOrDefault())
            End If

            Return row
        End Function

        Private Sub ApplyFilters()
            ' The collection is cleared and refilled rather than replaced, so the grid keeps the
            ' same ItemsSource.
            _filteredMembers.Clear()

            Dim filtered = _allMembers.AsEnumerable()

            ' The filters combine with AND. A blank or null search text applies no text filter.
            If Not String.IsNullOrWhiteSpace(_searchText) Then
                Dim search = _searchText.ToLower()
                filtered = filtered.Where(Function(r) _
                    r.Member.FullName.ToLower().Contains(search) _
                    OrElse (r.Member.Email IsNot Nothing AndAlso r.Member.Email.ToLower().Contains(search)))
            End If

            If _filterRole.HasValue Then
                filtered = filtered.Where(Function(r) r.Member.Role = _filterRole.Value)
            End If

            If _filterActiveOnly Then
                filtered = filtered.Where(Function(r) r.Member.IsActive)
            End If

            ' Rows are sorted by full name, so a newly added member appears in name order rather
            ' than at the end.
            For Each row In filtered.OrderBy(Function(r) r.Member.FullName)
                _filteredMembers.Add(row)
            Next
        End Sub

#End Region

#Region "Command Implementations"

        Private Sub AddMember()
            ' These defaults only seed the editor dialog. Nothing is added unless the dialog
            ' returns True.
            Dim newMember = New TeamMember() With {
                .FirstName = "New",
                .LastName = "Member",
                .Role = TeamRole.Developer,
                .IsActive = True,
                .DefaultCapacityHours = 40
            }

            If _dialogService.ShowTeamMemberEditor(newMember, _projectService.CurrentProject) Then
                _projectService.CurrentProject.TeamMembers.Add(newMember)
                ' Only the new row is built, and the existing rows are left as they are. BuildRow
                ' still looks up backlog items by the new member's Id.
                _allMembers.Add(BuildRow(newMember))
                _projectService.MarkDirty()
                ApplyFilters()
                OnPropertyChanged(NameOf(TeamCapacityTotal))
                OnPropertyChanged(NameOf(ActiveMemberCount))
            End If
        End Sub

        ''' <summary>
        ''' Uses the row passed as the command parameter when there is one, and falls back to the
        ''' current selection otherwise.
        ''' </summary>
        Private Sub EditMember(param As Object)
            Dim row = TryCast(param, TeamMemberRow)
            If row Is Nothing Then row = _selectedMember

            If row Is Nothing Then Return

            ' The editor changes the member object in place, so the rows are rebuilt afterwards to
            ' update names, roles and filter matches.
            If _dialogService.ShowTeamMemberEditor(row.Member, _projectService.CurrentProject) Then
                _projectService.MarkDirty()
                RefreshMembers()
            End If
        End Sub

        Private Sub DeleteMember()
            If _selectedMember Is Nothing Then Return

            Dim confirmed = _dialogService.ShowConfirmation(
                "Delete Team Member",
                $"Are you sure you want to remove '{_selectedMember.Member.FullName}' from the team?")

            If confirmed Then
                ' The member is removed from the project model and from the local row list, so the
                ' two collections stay in step without a full refresh.
                _projectService.CurrentProject.TeamMembers.Remove(_selectedMember.Member)
                _allMembers.Remove(_selectedMember)
                _projectService.MarkDirty()
                ' The selection is cleared before filtering, so no selection points at a row that
                ' is no longer in the grid.
                SelectedMember = Nothing
                ApplyFilters()
                OnPropertyChanged(NameOf(TeamCapacityTotal))
                OnPropertyChanged(NameOf(ActiveMemberCount))
                ' The removed member's points leave the team total too.
                OnPropertyChanged(NameOf(TotalAssignedPoints))
            End If
        End Sub

        Private Sub ClearFilters()
            ' The backing fields are set directly rather than through the setters, so the filter
            ' runs once at the end instead of once for each property.
            _searchText = String.Empty
            _filterRole = Nothing
            _filterActiveOnly = True
            OnPropertyChanged(NameOf(SearchText))
            OnPropertyChanged(NameOf(FilterRole))
            OnPropertyChanged(NameOf(FilterActiveOnly))
            ApplyFilters()
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Row view model for a team member in the grid.
    ''' </summary>
    Public Class TeamMemberRow
        ''' <summary>
        ''' The workload values below are calculated once by BuildRow and raise no change
        ''' notifications. They stay fixed until the rows are rebuilt.
        ''' </summary>
        Public Property Member As TeamMember
        Public Property ActiveItemCount As Integer
        Public Property TotalAssignedPoints As Integer
        Public Property PendingHours As Double
    End Class

End Namespace
