' Backs the start screen, which lists recent projects from the settings service and offers
' commands to create a project, open one from a file dialog, reopen a recent one, or import one
' through ShowPhantomImport. Opening by path is handed to SprintProjectWorkflow.Open. Creating and
' importing pass a finished SprintProject to the project service's CreateProject. The recent list
' is filled from settings at construction and refilled only when a recent file turns out to be
' missing and is removed, which is also when HasRecentProjects is raised again.
Imports System.Collections.ObjectModel
Imports System.IO
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
    ''' <summary>View-model for the start / home experience (home view, start screen).</summary>
    Public Class StartScreenViewModel
        Inherits ViewModelBase

        Private ReadOnly _projectService As ISprintProjectService
        Private ReadOnly _dialogService As ISprintDialogService
        Private ReadOnly _settingsService As ISprintSettingsService
        Private ReadOnly _navigationService As ISprintNavigationService
        ''' <summary>
        ''' Holds the settings list's entries; LoadRecentProjects refills it in place.
        ''' </summary>
        Private _recentProjects As New ObservableCollection(Of RecentProjectEntry)()

        Public Sub New(projectService As ISprintProjectService,
                       dialogService As ISprintDialogService,
                       settingsService As ISprintSettingsService,
                       navigationService As ISprintNavigationService)
            _projectService = projectService
            _dialogService = dialogService
            _settingsService = settingsService
            _navigationService = navigationService
            ' Fills the list right away so the screen shows recent projects on first display.
            LoadRecentProjects()
        End Sub

#Region "Properties"
        Public Property RecentProjects As ObservableCollection(Of RecentProjectEntry)
            Get
                Return _recentProjects
            End Get
            Set(value As ObservableCollection(Of RecentProjectEntry))
                SetProperty(_recentProjects, value)
            End Set
        End Property

        Private _selectedRecentProject As RecentProjectEntry
        Public Property SelectedRecentProject As RecentProjectEntry
            Get
                Return _selectedRecentProject
            End Get
            Set(value As RecentProjectEntry)
                SetProperty(_selectedRecentProject, value)
            End Set
        End Property

        Public ReadOnly Property HasRecentProjects As Boolean
            Get
                ' Read from the current count, and views learn of changes only through the
                ' notification raised in LoadRecentProjects.
                Return _recentProjects.Count > 0
            End Get
        End Property
#End Region

#Region "Commands"
        Private _newProjectCommand As RelayCommand
        Public ReadOnly Property NewProjectCommand As RelayCommand
            Get
                If _newProjectCommand Is Nothing Then
                    _newProjectCommand = New RelayCommand(
                        Sub(param) CreateNewProject(),
                        Nothing
                    )
                End If
                Return _newProjectCommand
            End Get
        End Property

        Private _openProjectCommand As RelayCommand
        Public ReadOnly Property OpenProjectCommand As RelayCommand
            Get
                If _openProjectCommand Is Nothing Then
                    _openProjectCommand = New RelayCommand(
                        Sub(param) OpenProject(),
                        Nothing
                    )
                End If
                Return _openProjectCommand
            End Get
        End Property

        Private _openRecentCommand As RelayCommand
        Public ReadOnly Property OpenRecentCommand As RelayCommand
            Get
                If _openRecentCommand Is Nothing Then
                    ' The bound parameter must be non-null to enable the command, and
                    ' OpenRecentProject further requires it to be a RecentProjectEntry.
                    _openRecentCommand = New RelayCommand(
                        Sub(param) OpenRecentProject(param),
                        Function(param) param IsNot Nothing
                    )
                End If
                Return _openRecentCommand
            End Get
        End Property

        Private _importFromPhantomCommand As RelayCommand
        Public ReadOnly Property ImportFromPhantomCommand As RelayCommand
            Get
                If _importFromPhantomCommand Is Nothing Then
                    _importFromPhantomCommand = New RelayCommand(
                        Sub(param) ImportFromPhantom(),
                        Nothing
                    )
                End If
                Return _importFromPhantomCommand
            End Get
        End Property
#End Region

#Region "Methods"
        Private Sub LoadRecentProjects()
            ' Refilled in place so bindings to the existing collection see the new items.
            _recentProjects.Clear()
            For Each entry In _settingsService.RecentProjects
                _recentProjects.Add(entry)
            Next
            OnPropertyChanged(NameOf(HasRecentProjects))
        End Sub

        Private Sub CreateNewProject()
            Dim project = _dialogService.ShowNewSprintProjectWizard()
            ' A Nothing result from the wizard creates nothing.
            If project IsNot Nothing Then
                _projectService.CreateProject(project)
            End If
        End Sub

        Private Sub OpenProject()
            ' The filter offers .sprint files first, with an all-files fallback. An empty or
            ' Nothing path is ignored.
            Dim filePath = _dialogService.ShowOpenFileDialog(
                "Sprint Project Files (*.sprint)|*.sprint|All Files (*.*)|*.*")
            If Not String.IsNullOrEmpty(filePath) Then
                SprintProjectWorkflow.Open(_projectService, _dialogService, _settingsService, filePath)
            End If
        End Sub

        Private Sub OpenRecentProject(param As Object)
            Dim entry = TryCast(param, RecentProjectEntry)
            If entry Is Nothing Then Return

            ' A stale entry is reported, removed from settings, and the list is reloaded so it
            ' disappears from the screen. The project is not opened.
            If Not File.Exists(entry.FilePath) Then
                _dialogService.ShowMessage("File Not Found", $"The file '{entry.FilePath}' no longer exists.")
                _settingsService.RemoveRecentProject(entry.FilePath)
                LoadRecentProjects()
                Return
            End If

            SprintProjectWorkflow.Open(_projectService, _dialogService, _settingsService, entry.FilePath)
        End Sub

        Private Sub ImportFromPhantom()
            ' When EnsureLicensed returns False, the import stops before any dialog is shown.
            If Not SprintLicense.EnsureLicensed() Then Return
            ' The project gets a default name and is passed to the import dialog. That same
            ' instance goes to CreateProject, so anything the dialog did to it is kept.
            Dim project = New SprintProject With {
                .Name = "Imported Project"
            }
            Dim result = _dialogService.ShowPhantomImport(project)
            ' Only a non-Nothing result that is confirmed registers the project, and any other
            ' outcome discards it.
            If result IsNot Nothing AndAlso result.Confirmed Then
                _projectService.CreateProject(project)
            End If
        End Sub
#End Region

    End Class
End Namespace
