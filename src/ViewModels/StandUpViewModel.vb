' Drives the daily stand-up board for the active sprint by building one StandUpEntryViewModel per
' active team member for the selected date, and exposes day-navigation, save and impediment
' commands. LoadEntries is the single place that rebuilds TeamEntries. It runs at construction
' when a project is already loaded, when the project service raises ProjectLoaded or
' SprintStarted, and whenever SelectedDate changes. Entries are looked up in the project's
' StandUpEntries by member, day and sprint, and missing ones are created and added to the project,
' so browsing a day fills in that day's records. ParticipationRate and BlockerCount are computed
' from TeamEntries when read, and the view sees new values only when LoadEntries or SaveAll raises
' their change notifications.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
    ''' <summary>View-model for the stand-up experience (stand-up board).</summary>
    Public Class StandUpViewModel
        Inherits ViewModelBase

        Private ReadOnly _projectService As ISprintProjectService
        Private ReadOnly _dialogService As ISprintDialogService
        Private _selectedDate As Date
        ''' <summary>
        ''' LoadEntries fills this collection in place rather than replacing it, so a view bound to
        ''' it keeps the same instance across reloads.
        ''' </summary>
        Private _teamEntries As ObservableCollection(Of StandUpEntryViewModel)

        Public Sub New(projectService As ISprintProjectService, dialogService As ISprintDialogService)
            _projectService = projectService
            _dialogService = dialogService
            _teamEntries = New ObservableCollection(Of StandUpEntryViewModel)()
            _selectedDate = Date.Today
            ' Both events trigger a full rebuild of the entries, and the handlers ignore the
            ' sender and event arguments.
            ListenTo(Of ISprintProjectService)(_projectService, "ProjectLoaded", Sub(s, e) LoadEntries())
            ListenTo(Of ISprintProjectService)(_projectService, "SprintStarted", Sub(s, e) LoadEntries())
            ' Covers a project that was loaded before this view-model existed, because the
            ' subscriptions above only catch later loads.
            If _projectService.IsProjectLoaded Then
                LoadEntries()
            End If
        End Sub

#Region "Properties"
        Public ReadOnly Property ActiveSprint As Sprint
            Get
                Return _projectService.ActiveSprint
            End Get
        End Property

        Public ReadOnly Property HasActiveSprint As Boolean
            Get
                Return _projectService.ActiveSprint IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property SprintName As String
            Get
                Return If(ActiveSprint Is Nothing, String.Empty, ActiveSprint.Name)
            End Get
        End Property

        Public Property SelectedDate As Date
            Get
                Return _selectedDate
            End Get
            Set(value As Date)
                ' SetProperty acts as the change test, so assigning the same date again does not
                ' reload. IsToday and DateDisplayText are derived from the backing field and need
                ' their own notifications.
                If SetProperty(_selectedDate, value) Then
                    LoadEntries()
                    OnPropertyChanged(NameOf(IsToday))
                    OnPropertyChanged(NameOf(DateDisplayText))
                End If
            End Set
        End Property

        Public ReadOnly Property IsToday As Boolean
            Get
                Return _selectedDate.Date = Date.Today
            End Get
        End Property

        Public ReadOnly Property DateDisplayText As String
            Get
                If IsToday Then Return "Today"
                ' Any other day is shown as the short weekday, abbreviated month and day number,
                ' with no year.
                Return _selectedDate.ToString("ddd, MMM d")
            End Get
        End Property

        Public Property TeamEntries As ObservableCollection(Of StandUpEntryViewModel)
            Get
                Return _teamEntries
            End Get
            Set(value As ObservableCollection(Of StandUpEntryViewModel))
                SetProperty(_teamEntries, value)
            End Set
        End Property

        Public ReadOnly Property ParticipationRate As String
            Get
                ' With no entries the fixed text "0/0" is returned. Otherwise the text is logged
                ' over total, so 3 of 5 members logged gives "3/5".
                If _teamEntries.Count = 0 Then Return "0/0"
                Dim logged = _teamEntries.Where(Function(e) e.IsLogged).Count()
                Return $"{logged}/{_teamEntries.Count}"
            End Get
        End Property

        Public ReadOnly Property BlockerCount As Integer
            Get
                ' Counts entries that have blockers, not individual blockers, so two members with
                ' blockers give 2 whatever their blocker text says.
                Return _teamEntries.Where(Function(e) e.HasBlockers).Count()
            End Get
        End Property
#End Region

#Region "Commands"
        Private _previousDayCommand As RelayCommand
        Public ReadOnly Property PreviousDayCommand As RelayCommand
            Get
                If _previousDayCommand Is Nothing Then
                    ' No can-execute predicate is given, so stepping back a day has no limit here.
                    _previousDayCommand = New RelayCommand(
                        Sub(param) SelectedDate = _selectedDate.AddDays(-1),
                        Nothing
                    )
                End If
                Return _previousDayCommand
            End Get
        End Property

        Private _nextDayCommand As RelayCommand
        Public ReadOnly Property NextDayCommand As RelayCommand
            Get
                If _nextDayCommand Is Nothing Then
                    ' Stepping forward is enabled only while the selected day is before today, so
                    ' on yesterday it can still step to today but never past it.
                    _nextDayCommand = New RelayCommand(
                        Sub(param) SelectedDate = _selectedDate.AddDays(1),
                        Function(param) _selectedDate < Date.Today
                    )
                End If
                Return _nextDayCommand
            End Get
        End Property

        Private _goToTodayCommand As RelayCommand
        Public ReadOnly Property GoToTodayCommand As RelayCommand
            Get
                If _goToTodayCommand Is Nothing Then
                    ' Enabled only when another day is selected, and it goes through SelectedDate
                    ' so the entries reload.
                    _goToTodayCommand = New RelayCommand(
                        Sub(param) SelectedDate = Date.Today,
                        Function(param) Not IsToday
                    )
                End If
                Return _goToTodayCommand
            End Get
        End Property

        Private _saveAllCommand As RelayCommand
        Public ReadOnly Property SaveAllCommand As RelayCommand
            Get
                If _saveAllCommand Is Nothing Then
                    _saveAllCommand = New RelayCommand(
                        Sub(param) SaveAll(),
                        Nothing
                    )
                End If
                Return _saveAllCommand
            End Get
        End Property

        Private _createImpedimentCommand As RelayCommand
        Public ReadOnly Property CreateImpedimentCommand As RelayCommand
            Get
                If _createImpedimentCommand Is Nothing Then
                    ' Enabled for any non-null parameter, and CreateImpediment then rechecks that
                    ' it is an entry view-model that has blockers.
                    _createImpedimentCommand = New RelayCommand(
                        Sub(param) CreateImpediment(param),
                        Function(param) param IsNot Nothing
                    )
                End If
                Return _createImpedimentCommand
            End Get
        End Property
#End Region

#Region "Methods"
        Private Sub LoadEntries()
            ' Clearing first means an early return leaves the board empty when no project is
            ' loaded or no sprint is active.
            _teamEntries.Clear()

            If Not _projectService.IsProjectLoaded OrElse ActiveSprint Is Nothing Then
                OnPropertyChanged(NameOf(HasActiveSprint))
                OnPropertyChanged(NameOf(SprintName))
                Return
            End If

            ' Inactive members get no row and no stored entry.
            Dim activeMembers = _projectService.CurrentProject.TeamMembers _
                .Where(Function(m) m.IsActive)

            For Each member In activeMembers
                ' Matches on member, calendar day with the time ignored, and the active sprint, so
                ' the same member and day in another sprint gets a separate entry.
                Dim existingEntry = _projectService.CurrentProject.StandUpEntries _
                    .FirstOrDefault(Function(e) e.TeamMemberId = member.Id AndAlso e.Date.Date = _selectedDate.Date AndAlso e.SprintId = ActiveSprint.Id)

                ' A missing entry is created and added to the project's list at once, so the entry
                ' view-model edits the stored object and later lookups for this day find it
                ' instead of adding a duplicate.
                If existingEntry Is Nothing Then
                    existingEntry = New StandUpEntry With {
                        .SprintId = ActiveSprint.Id,
                        .TeamMemberId = member.Id,
                        .Date = _selectedDate
                    }
                    _projectService.CurrentProject.StandUpEntries.Add(existingEntry)
                End If

                _teamEntries.Add(New StandUpEntryViewModel(existingEntry, member))
            Next

            ' The summary properties are computed when read, so they need explicit notifications
            ' after the rebuild.
            OnPropertyChanged(NameOf(HasActiveSprint))
            OnPropertyChanged(NameOf(SprintName))
            OnPropertyChanged(NameOf(ParticipationRate))
            OnPropertyChanged(NameOf(BlockerCount))
        End Sub

        Private Sub SaveAll()
            ' Edits made through the entry view-models are flagged for saving through MarkDirty,
            ' and the summaries are raised again because logging or blocker changes alter them.
            _projectService.MarkDirty()
            OnPropertyChanged(NameOf(ParticipationRate))
            OnPropertyChanged(NameOf(BlockerCount))
        End Sub

        Private Sub CreateImpediment(param As Object)
            Dim entry = TryCast(param, StandUpEntryViewModel)
            ' Quietly ignores a parameter that is not an entry view-model, and an entry without
            ' blockers.
            If entry Is Nothing OrElse Not entry.HasBlockers Then Return

            ' Uses the blocker text as the description, dates the impediment with the selected
            ' board day rather than the current day, and ties it to the active sprint.
            Dim impediment As New Impediment With {
                .Title = $"Blocker: {entry.MemberName}",
                .Description = entry.Blockers,
                .RaisedById = entry.TeamMember.Id,
                .RaisedDate = _selectedDate,
                .Status = ImpedimentStatus.Open,
                .SprintId = ActiveSprint.Id
            }

            ' Added directly to the project's impediment list, then flagged for saving.
            _projectService.CurrentProject.Impediments.Add(impediment)
            _projectService.MarkDirty()
        End Sub
#End Region

    End Class
End Namespace
