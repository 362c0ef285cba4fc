' Keeps the application shell in sync with the loaded project, routes navigation between screens,
' and adapts the sidebar to the window width. Every project service event ends in
' RefreshProjectState, which recomputes the header and status texts. A project load also opens the
' dashboard, and a close opens the start screen. Navigation keys are mapped to new view models
' handed to the navigation service, which owns the current view. Its Navigated event is what
' raises the CurrentViewModel change. Five views need a license, and losing the license while one
' of them is shown sends the user back to the dashboard.
Imports System.ComponentModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
    ''' <summary>
    ''' Main shell view model coordinating navigation, project state, and services.
    ''' Implements tiered navigation: IsSidebarExpanded (true = full labels),
    ''' IsSidebarVisible (false = hidden behind hamburger below 800px).
    ''' </summary>
    Public Class ShellViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' The metrics service may be Nothing because its constructor parameter is optional; it is
        ''' passed unchanged to the dashboard, epic board, velocity and metrics views.
        ''' </summary>
        Private ReadOnly _projectService As ISprintProjectService
        Private ReadOnly _navigationService As ISprintNavigationService
        Private ReadOnly _dialogService As ISprintDialogService
        Private ReadOnly _settingsService As ISprintSettingsService
        Private ReadOnly _metricsService As IMetricsService

        Private _currentViewModel As ViewModelBase
        ''' <summary>
        ''' Title shown while no project is loaded; RefreshProjectState restores this same text when
        ''' the project goes away.
        ''' </summary>
        Private _projectName As String = "Phantom Sprint"
        Private _saveStatus As String = String.Empty
        Private _activeSprintName As String = String.Empty
        Private _activeSprintDaysRemaining As String = String.Empty
        Private _sprintProgressText As String = String.Empty
        Private _impedimentCount As Integer
        ''' <summary>
        ''' Defaults to False here, but the constructor sets it to True before any binding reads it.
        ''' </summary>
        Private _isSidebarExpanded As Boolean
        Private _isSidebarVisible As Boolean = True

        ''' <summary>
        ''' Creates a new ShellViewModel wired to the required services.
        ''' </summary>
        Public Sub New(projectService As ISprintProjectService,
                        navigationService As ISprintNavigationService,
                        dialogService As ISprintDialogService,
                        settingsService As ISprintSettingsService,
                        Optional metricsService As IMetricsService = Nothing)
            _projectService = projectService
            _navigationService = navigationService
            _dialogService = dialogService
            _settingsService = settingsService
            _metricsService = metricsService
            ' Starts in the wide layout, which matches the state UpdateSidebarForWidth sets for
            ' widths of 1200 or more, until the first width update arrives.
            _isSidebarExpanded = True

            ' License status is shared state, so a change made anywhere re-raises IsLicensed here
            ' and may force a redirect away from a licensed view.
            AddHandler SprintLicense.Service.StatusChanged, AddressOf OnLicenseStatusChanged

            ' Only a project load triggers navigation (to the dashboard); saved, dirty-state and
            ' sprint start/complete events just refresh the displayed texts, and a close refreshes
            ' and then shows the start screen.
            AddHandler _projectService.ProjectLoaded, AddressOf OnProjectChanged
            AddHandler _projectService.ProjectSaved, AddressOf OnProjectStateChanged
            AddHandler _projectService.ProjectClosed, AddressOf OnProjectClosed
            AddHandler _projectService.DirtyStateChanged, AddressOf OnProjectStateChanged
            AddHandler _projectService.SprintStarted, AddressOf OnProjectStateChanged
            AddHandler _projectService.SprintCompleted, AddressOf OnProjectStateChanged
            ' Needed because CurrentViewModel has no field of its own; without this handler
            ' bindings would never learn that the view changed.
            AddHandler _navigationService.Navigated, AddressOf OnNavigated
        End Sub

        ''' <summary>
        ''' Reading and writing both pass through the navigation service; the setter raises no
        ''' change itself and relies on the Navigated event for that.
        ''' </summary>
        Public Property CurrentViewModel() As ViewModelBase
            Get
                Return _navigationService.CurrentViewModel
            End Get
            Set(value As ViewModelBase)
                _navigationService.NavigateTo(value)
            End Set
        End Property

        Public Property ProjectName() As String
            Get
                Return _projectName
            End Get
            Set(value As String)
                SetProperty(_projectName, value)
            End Set
        End Property

        Public Property SaveStatus() As String
            Get
                Return _saveStatus
            End Get
            Set(value As String)
                SetProperty(_saveStatus, value)
            End Set
        End Property

        Public Property ActiveSprintName() As String
            Get
                Return _activeSprintName
            End Get
            Set(value As String)
                SetProperty(_activeSprintName, value)
            End Set
        End Property

        Public Property ActiveSprintDaysRemaining() As String
            Get
                Return _activeSprintDaysRemaining
            End Get
            Set(value As String)
                SetProperty(_activeSprintDaysRemaining, value)
            End Set
        End Property

        Public Property SprintProgressText() As String
            Get
                Return _sprintProgressText
            End Get
            Set(value As String)
                SetProperty(_sprintProgressText, value)
            End Set
        End Property

        ''' <summary>
        ''' Number of impediments whose status is Open or InProgress, recomputed on each project
        ''' refresh.
        ''' </summary>
        Public Property ImpedimentCount() As Integer
            Get
                Return _impedimentCount
            End Get
            Set(value As Integer)
                SetProperty(_impedimentCount, value)
            End Set
        End Property

        Public Property IsSidebarExpanded() As Boolean
            Get
                Return _isSidebarExpanded
            End Get
            Set(value As Boolean)
                SetProperty(_isSidebarExpanded, value)
            End Set
        End Property

        ''' <summary>
        ''' Set to False only by UpdateSidebarForWidth below 800 px; the toggle command forces it
        ''' back to True.
        ''' </summary>
        Public Property IsSidebarVisible() As Boolean
            Get
                Return _isSidebarVisible
            End Get
            Set(value As Boolean)
                SetProperty(_isSidebarVisible, value)
            End Set
        End Property

        ''' <summary>
        ''' Computed from the project service, so its change notification is raised by name in
        ''' RefreshProjectState rather than by a setter.
        ''' </summary>
        Public ReadOnly Property IsProjectLoaded() As Boolean
            Get
                Return _projectService.IsProjectLoaded
            End Get
        End Property

        Public ReadOnly Property HasActiveSprint() As Boolean
            Get
                ' The AndAlso short-circuit keeps ActiveSprint from being read while no project is
                ' loaded.
                Return _projectService.IsProjectLoaded AndAlso _projectService.ActiveSprint IsNot Nothing
            End Get
        End Property

        Private _navigateCommand As RelayCommand
        Public ReadOnly Property NavigateCommand() As RelayCommand
            Get
                ' Built lazily on first read and reused. The parameter is turned into a string key
                ' for OnNavigate, and the command can run only while a project is loaded.
                If _navigateCommand Is Nothing Then
                    _navigateCommand = New RelayCommand(
                        Sub(param) OnNavigate(CStr(param)),
                        Function(param) _projectService.IsProjectLoaded)
                End If
                Return _navigateCommand
            End Get
        End Property

        Private _newProjectCommand As RelayCommand
        Public ReadOnly Property NewProjectCommand() As RelayCommand
            Get
                If _newProjectCommand Is Nothing Then
                    ' New and Open have no CanExecute check, so they stay available on the start
                    ' screen with no project loaded.
                    _newProjectCommand = New RelayCommand(Sub(param) OnNewProject())
                End If
                Return _newProjectCommand
            End Get
        End Property

        Private _openProjectCommand As RelayCommand
        Public ReadOnly Property OpenProjectCommand() As RelayCommand
            Get
                If _openProjectCommand Is Nothing Then
                    _openProjectCommand = New RelayCommand(Sub(param) OnOpenProject())
                End If
                Return _openProjectCommand
            End Get
        End Property

        Private _saveProjectCommand As RelayCommand
        Public ReadOnly Property SaveProjectCommand() As RelayCommand
            Get
                If _saveProjectCommand Is Nothing Then
                    ' Save and Save As are disabled until a project is loaded.
                    _saveProjectCommand = New RelayCommand(
                        Sub(param) OnSaveProject(),
                        Function(param) _projectService.IsProjectLoaded)
                End If
                Return _saveProjectCommand
            End Get
        End Property

        Private _saveAsCommand As RelayCommand
        Public ReadOnly Property SaveAsCommand() As RelayCommand
            Get
                If _saveAsCommand Is Nothing Then
                    _saveAsCommand = New RelayCommand(
                        Sub(param) OnSaveAs(),
                        Function(param) _projectService.IsProjectLoaded)
                End If
                Return _saveAsCommand
            End Get
        End Property

        Private _toggleSidebarCommand As RelayCommand
        Public ReadOnly Property ToggleSidebarCommand() As RelayCommand
            Get
                If _toggleSidebarCommand Is Nothing Then
                    _toggleSidebarCommand = New RelayCommand(
                        Sub(param)
                            ' Making the sidebar visible first lets the same button bring back a
                            ' hidden sidebar. For example, at width 700 the sidebar is hidden; one
                            ' toggle shows it and flips it between full labels and compact.
                            IsSidebarVisible = True
                            IsSidebarExpanded = Not IsSidebarExpanded
                        End Sub)
                End If
                Return _toggleSidebarCommand
            End Get
        End Property

        ''' <summary>
        ''' Whether the user has a valid license.
        ''' </summary>
        Public ReadOnly Property IsLicensed() As Boolean
            Get
                ' Read straight from the shared license state; the change notification comes from
                ' OnLicenseStatusChanged.
                Return SprintLicense.IsLicensed
            End Get
        End Property

        Private _licenseCommand As RelayCommand
        Public ReadOnly Property LicenseCommand() As RelayCommand
            Get
                If _licenseCommand Is Nothing Then
                    _licenseCommand = New RelayCommand(Sub(param) SprintLicense.ShowDialog())
                End If
                Return _licenseCommand
            End Get
        End Property

        ''' <summary>
        ''' Exact types of the views that OnNavigate guards with EnsureLicensed: charts, retro,
        ''' epics, metrics and flow.
        ''' </summary>
        Private Shared ReadOnly LicensedViewModels As Type() = {
            GetType(BurndownViewModel),
            GetType(RetrospectiveViewModel),
            GetType(EpicBoardViewModel),
            GetType(VelocityViewModel),
            GetType(MetricsViewModel)
        }

        Private Sub OnLicenseStatusChanged()
            OnPropertyChanged("IsLicensed")
            Dim current = _navigationService.CurrentViewModel
            ' The redirect happens only when the license is lost and the current view's exact type
            ' is in the licensed list. It also needs a loaded project, because the dashboard is
            ' built from project data.
            If Not SprintLicense.IsLicensed AndAlso current IsNot Nothing AndAlso
               LicensedViewModels.Contains(current.GetType()) AndAlso
               _projectService.IsProjectLoaded Then
                OnNavigate("Dashboard")
            End If
        End Sub

        Private Sub OnNavigate(target As String)
            ' Keys are matched case-insensitively, so "Dashboard" hits the "dashboard" case.
            ' Unknown keys match no case and leave the current view in place. A Nothing target
            ' fails on ToLowerInvariant. Each visit builds a fresh view model, so a screen's state
            ' is not kept between visits.
            Select Case target.ToLowerInvariant()
                Case "dashboard"
                    _navigationService.NavigateTo(New DashboardViewModel(_projectService, _dialogService, _metricsService, _navigationService))
                Case "backlog"
                    _navigationService.NavigateTo(New ProductBacklogViewModel(_projectService, _dialogService))
                Case "sprint"
                    _navigationService.NavigateTo(New SprintPlanningViewModel(_projectService, _dialogService, _navigationService))
                Case "board"
                    _navigationService.NavigateTo(New SprintBoardViewModel(_projectService, _dialogService))
                Case "charts"
                    ' When EnsureLicensed returns False, the method returns before any view model
                    ' is created or navigated to.
                    If Not SprintLicense.EnsureLicensed() Then Return
                    _navigationService.NavigateTo(New BurndownViewModel(_projectService))
                Case "standup"
                    _navigationService.NavigateTo(New StandUpViewModel(_projectService, _dialogService))
                Case "retro"
                    If Not SprintLicense.EnsureLicensed() Then Return
                    _navigationService.NavigateTo(New RetrospectiveViewModel(_projectService, _dialogService, Nothing))
                Case "team"
                    _navigationService.NavigateTo(New TeamListViewModel(_projectService, _dialogService))
                Case "epics"
                    If Not SprintLicense.EnsureLicensed() Then Return
                    _navigationService.NavigateTo(New EpicBoardViewModel(_projectService, _dialogService, _metricsService))
                Case "blockers"
                    _navigationService.NavigateTo(New ImpedimentListViewModel(_projectService, _dialogService))
                Case "metrics"
                    If Not SprintLicense.EnsureLicensed() Then Return
                    _navigationService.NavigateTo(New VelocityViewModel(_projectService, _metricsService))
                Case "flow"
                    If Not SprintLicense.EnsureLicensed() Then Return
                    _navigationService.NavigateTo(New MetricsViewModel(_projectService, _metricsService))
                Case "review"
                    _navigationService.NavigateTo(New SprintReviewViewModel(_projectService))
                Case "settings"
                    _navigationService.NavigateTo(New SprintProjectSettingsViewModel(_projectService))
            End Select
        End Sub

        Private Sub OnNewProject()
            ' The wizard runs before the replacement check, so cancelling it (it returns Nothing)
            ' never reaches that check, and the current project is left untouched.
            Dim project = _dialogService.ShowNewSprintProjectWizard()
            If project Is Nothing Then Return
            ' The project is created only if the replacement of the current project is confirmed.
            If Not SprintProjectWorkflow.ConfirmReplacement(_projectService, _dialogService, _settingsService) Then Return
            _projectService.CreateProject(project)
        End Sub

        Private Sub OnOpenProject()
            ' The filter alternates display text and pattern: .sprint files first, then all files.
            Dim path = _dialogService.ShowOpenFileDialog("Sprint Project Files (*.sprint)|*.sprint|All Files (*.*)|*.*")
            ' A Nothing or empty path means the dialog was cancelled.
            If path Is Nothing OrElse path = String.Empty Then Return
            SprintProjectWorkflow.Open(_projectService, _dialogService, _settingsService, path)
        End Sub

        Private Sub OnSaveProject()
            ' False selects a plain save; OnSaveAs passes True for the save-as path.
            SprintProjectWorkflow.Save(_projectService, _dialogService, _settingsService, False)
            ' Refreshes explicitly after the workflow returns, so the save status text is up to
            ' date whether or not a ProjectSaved event was raised.
            RefreshProjectState()
        End Sub

        Private Sub OnSaveAs()
            SprintProjectWorkflow.Save(_projectService, _dialogService, _settingsService, True)
            RefreshProjectState()
        End Sub

        ''' <summary>
        ''' Raises the two computed flags by name and then rewrites every display property from the
        ''' project service, with one branch for a loaded project and one for none.
        ''' </summary>
        Private Sub RefreshProjectState()
            OnPropertyChanged("IsProjectLoaded")
            OnPropertyChanged("HasActiveSprint")
            If _projectService.IsProjectLoaded Then
                ProjectName = _projectService.CurrentProject.Name
                If _projectService.HasUnsavedChanges Then
                    SaveStatus = "● Unsaved changes"
                Else
                    SaveStatus = "✓ All changes saved"
                End If

                Dim activeSprint = _projectService.ActiveSprint
                If activeSprint IsNot Nothing Then
                    ActiveSprintName = activeSprint.Name
                    ActiveSprintDaysRemaining = activeSprint.DaysRemaining.ToString()
                    ' Sums the points of backlog items that belong to the active sprint and are
                    ' Done, counting missing points as 0. For example, Done items worth 3, 5 and
                    ' Nothing give 8; with 13 committed points the text becomes "8/13 pts". Items
                    ' in another sprint or with no SprintId are skipped.
                    Dim donePoints As Integer = _projectService.CurrentProject.Backlog.Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = activeSprint.Id AndAlso b.Status = SprintItemStatus.Done).Sum(Function(b) b.StoryPoints.GetValueOrDefault())
                    SprintProgressText = $"{donePoints}/{activeSprint.CommittedPoints} pts"
                Else
                    ActiveSprintName = String.Empty
                    ActiveSprintDaysRemaining = String.Empty
                    SprintProgressText = "No active sprint"
                End If

                ' A Nothing impediment list counts as 0. Otherwise, 2 Open and 1 InProgress give
                ' 3, and items in any other status are not counted.
                If _projectService.CurrentProject.Impediments IsNot Nothing Then
                    ImpedimentCount = _projectService.CurrentProject.Impediments.Where(Function(imp) imp.Status = ImpedimentStatus.Open OrElse imp.Status = ImpedimentStatus.InProgress).Count()
                Else
                    ImpedimentCount = 0
                End If
            Else
                ' With no project loaded, every display property goes back to its initial value.
                ProjectName = "Phantom Sprint"
                SaveStatus = String.Empty
                ActiveSprintName = String.Empty
                ActiveSprintDaysRemaining = String.Empty
                SprintProgressText = String.Empty
                ImpedimentCount = 0
            End If
        End Sub

        Private Sub OnAutoSaved()
            ' "HH:mm" is the 24-hour clock, so a save at 2:05 pm shows "Auto-saved 14:05".
            SaveStatus = $"Auto-saved {DateTime.Now:HH:mm}"
        End Sub

        Public Sub UpdateSidebarForWidth(windowWidth As Double)
            ' Three tiers: 1200 or more gives full labels; 800 to 1199 gives a visible compact
            ' sidebar (for example, 1000 gives compact); below 800 the sidebar is hidden.
            If windowWidth >= 1200 Then
                IsSidebarExpanded = True
                IsSidebarVisible = True
            ElseIf windowWidth >= 800 Then
                IsSidebarExpanded = False
                IsSidebarVisible = True
            Else
                ' The expanded flag is left as it is here; widening past 800 sets it again in the
                ' branches above.
                IsSidebarVisible = False
            End If
        End Sub

        Private Sub OnProjectChanged(sender As Object, e As EventArgs)
            RefreshProjectState()
            ' Refreshes before navigating, so the dashboard opens with the header texts already
            ' updated for the new project.
            OnNavigate("Dashboard")
        End Sub

        Private Sub OnProjectStateChanged(sender As Object, e As EventArgs)
            RefreshProjectState()
        End Sub

        Private Sub OnProjectClosed(sender As Object, e As EventArgs)
            RefreshProjectState()
            ' The start screen needs the settings and navigation services as well as the project
            ' and dialog services.
            _navigationService.NavigateTo(New StartScreenViewModel(_projectService, _dialogService, _settingsService, _navigationService))
        End Sub

        Private Sub OnNavigated(sender As Object, e As EventArgs)
            ' Makes bindings re-read CurrentViewModel from the navigation service after every
            ' navigation, however it was started.
            OnPropertyChanged("CurrentViewModel")
        End Sub

    End Class

End Namespace
