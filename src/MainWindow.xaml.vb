' Hosts the application shell. The constructor builds one instance of each service, loads saved
' settings and creates the shell view model as the DataContext. It then restores the saved window
' bounds, hooks the auto-save notice and opens the start screen. CreateViewModel is the factory
' behind navigation, so every screen is built from the same shared services. The window's own
' events handle the license check, custom title-bar chrome, confirming unsaved work before
' closing, saving window bounds and passing width changes to the shell.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.Services.Interfaces
Imports Phantom_Sprint.ViewModels

Public Class MainWindow
    Inherits Window

    Private ReadOnly _settingsService As ISprintSettingsService
    Private ReadOnly _fileService As ISprintFileService
    Private ReadOnly _projectService As ISprintProjectService
    Private ReadOnly _navigationService As ISprintNavigationService
    Private ReadOnly _dialogService As ISprintDialogService
    Private ReadOnly _metricsService As IMetricsService

    Public Sub New()
        InitializeComponent()

        ' Settings are loaded first so that the shell and the window-state read below work from
        ' persisted values rather than defaults.
        _settingsService = New SprintSettingsService()
        _settingsService.Load()
        _fileService = New SprintFileService()
        _projectService = New SprintProjectService(_fileService)
        _navigationService = New SprintNavigationService(Function(vmType As Type) CreateViewModel(vmType))
        _dialogService = New SprintDialogService()
        _metricsService = New MetricsService()

        ' This one shell instance is the DataContext, and CreateViewModel hands it back for the
        ' ShellViewModel type instead of building a second one.
        Dim shell As New ShellViewModel(_projectService, _navigationService, _dialogService, _settingsService, _metricsService)
        DataContext = shell

        ' The bounds are applied before maximizing, so restoring from maximized returns the window
        ' to these saved normal-size bounds.
        Dim savedState As WindowStateInfo = _settingsService.GetWindowState()
        Width = savedState.Width
        Height = savedState.Height
        Left = savedState.Left
        Top = savedState.Top
        If savedState.IsMaximized Then
            WindowState = WindowState.Maximized
        End If

        AddHandler _fileService.AutoSaved, Sub(s As Object, e As EventArgs)
                                               ' The HH:mm format is a 24-hour clock, so an
                                               ' auto-save at 9:05 pm shows "Recovery copy saved
                                               ' 21:05 · Unsaved changes".
                                               shell.SaveStatus = String.Format("Recovery copy saved {0:HH:mm} · Unsaved changes", Date.Now)
                                           End Sub

        ' Navigation to the start screen happens last, after DataContext and every service field
        ' are set, because the factory depends on them.
        _navigationService.NavigateTo(CreateViewModel(GetType(StartScreenViewModel)))
    End Sub

    ''' <summary>
    ''' This is an Async Sub event handler, so the window keeps loading while the startup check is
    ''' awaited.
    ''' </summary>
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Await SprintLicense.Service.StartupCheckAsync()
    End Sub

    ''' <summary>
    ''' The license service is disposed only once the window has fully closed, which happens after
    ''' Closing has run and was not cancelled.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        SprintLicense.Service.Dispose()
    End Sub

    ''' <summary>
    ''' Returns a new view model on each call for each listed type, except the shell, which is
    ''' reused. Each screen receives only the services its constructor takes. A type not in the list
    ''' yields Nothing.
    ''' </summary>
    Private Function CreateViewModel(vmType As Type) As ViewModelBase
        Dim result As ViewModelBase
        If vmType Is GetType(ShellViewModel) Then
            result = DirectCast(DataContext, ViewModelBase)
        ElseIf vmType Is GetType(StartScreenViewModel) Then
            result = New StartScreenViewModel(_projectService, _dialogService, _settingsService, _navigationService)
        ElseIf vmType Is GetType(ProductBacklogViewModel) Then
            result = New ProductBacklogViewModel(_projectService, _dialogService)
        ElseIf vmType Is GetType(TeamListViewModel) Then
            result = New TeamListViewModel(_projectService, _dialogService)
        ElseIf vmType Is GetType(SprintPlanningViewModel) Then
            result = New SprintPlanningViewModel(_projectService, _dialogService, _navigationService)
        ElseIf vmType Is GetType(SprintBoardViewModel) Then
            result = New SprintBoardViewModel(_projectService, _dialogService)
        ElseIf vmType Is GetType(StandUpViewModel) Then
            result = New StandUpViewModel(_projectService, _dialogService)
        ElseIf vmType Is GetType(BurndownViewModel) Then
            result = New BurndownViewModel(_projectService)
        ElseIf vmType Is GetType(RetrospectiveViewModel) Then
            result = New RetrospectiveViewModel(_projectService, _dialogService, Nothing)
        ElseIf vmType Is GetType(VelocityViewModel) Then
            result = New VelocityViewModel(_projectService, _metricsService)
        ElseIf vmType Is GetType(MetricsViewModel) Then
            result = New MetricsViewModel(_projectService, _metricsService)
        ElseIf vmType Is GetType(ImpedimentListViewModel) Then
            result = New ImpedimentListViewModel(_projectService, _dialogService)
        ElseIf vmType Is GetType(EpicBoardViewModel) Then
            result = New EpicBoardViewModel(_projectService, _dialogService, _metricsService)
        ElseIf vmType Is GetType(DashboardViewModel) Then
            result = New DashboardViewModel(_projectService, _dialogService, _metricsService, _navigationService)
        ElseIf vmType Is GetType(SprintProjectSettingsViewModel) Then
            result = New SprintProjectSettingsViewModel(_projectService)
        Else
            result = Nothing
        End If
        Return result
    End Function

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' A double-click toggles maximize and returns early, so DragMove is not started for that
        ' click.
        If e.ClickCount = 2 Then
            ToggleMaximize()
            Return
        End If
        DragMove()
    End Sub

    Private Sub MinimizeButton_Click(sender As Object, e As RoutedEventArgs)
        WindowState = WindowState.Minimized
    End Sub

    Private Sub MaximizeButton_Click(sender As Object, e As RoutedEventArgs)
        ToggleMaximize()
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If _projectService IsNot Nothing Then
            ' If the user declines, the close is cancelled before auto-save is stopped or bounds
            ' are saved, so both keep their current state.
            If Not SprintProjectWorkflow.ConfirmReplacement(_projectService, _dialogService, _settingsService) Then
                e.Cancel = True
                Return
            End If
            ' Auto-save is stopped before the window goes away so that no recovery write or
            ' AutoSaved status update runs during shutdown.
            _fileService.StopAutoSave()
            SaveWindowState()
        End If
    End Sub

    Private Sub ToggleMaximize()
        ' Any state other than Maximized, including Minimized, goes to Maximized.
        If WindowState = WindowState.Maximized Then
            WindowState = WindowState.Normal
            Return
        End If
        WindowState = WindowState.Maximized
    End Sub

    Private Sub SaveWindowState()
        Dim isMaximized As Boolean = WindowState = WindowState.Maximized
        ' Only in the Normal state do Width, Height, Left and Top describe the restorable window.
        ' When the window is maximized or minimized, RestoreBounds holds the normal-size bounds
        ' instead, and only the maximized case saves the flag as True.
        If WindowState = WindowState.Normal Then
            _settingsService.SaveWindowState(Width, Height, Left, Top, isMaximized)
            Return
        End If
        _settingsService.SaveWindowState(RestoreBounds.Width, RestoreBounds.Height, RestoreBounds.Left, RestoreBounds.Top, isMaximized)
    End Sub

    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' TryCast guards against a DataContext that is not yet set or not a shell, since
        ' SizeChanged can fire before the constructor assigns it.
        Dim shell As ShellViewModel = TryCast(DataContext, ShellViewModel)
        If shell IsNot Nothing Then
            shell.UpdateSidebarForWidth(ActualWidth)
        End If
    End Sub

End Class
