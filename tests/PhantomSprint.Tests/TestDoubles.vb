Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.Services.Interfaces
Imports Phantom_Sprint.ViewModels

''' <summary>
''' Hands every call to a real SprintFileService except the auto-save timer, a WPF
''' DispatcherTimer that cannot run here.
''' </summary>
Friend Class FileServiceWithoutTimer
    Implements ISprintFileService

    Private ReadOnly _inner As New SprintFileService()

    Public Event AutoSaved As EventHandler Implements ISprintFileService.AutoSaved

    Public Function SerializeProject(project As SprintProject) As String Implements ISprintFileService.SerializeProject
        Return _inner.SerializeProject(project)
    End Function

    Public Function DeserializeProject(json As String) As SprintProject Implements ISprintFileService.DeserializeProject
        Return _inner.DeserializeProject(json)
    End Function

    Public Function SaveToFile(project As SprintProject, filePath As String) As Boolean Implements ISprintFileService.SaveToFile
        Return _inner.SaveToFile(project, filePath)
    End Function

    Public Function LoadFromFile(filePath As String) As SprintProject Implements ISprintFileService.LoadFromFile
        Return _inner.LoadFromFile(filePath)
    End Function

    Public Sub StartAutoSave(project As SprintProject, filePath As String, intervalMinutes As Integer) Implements ISprintFileService.StartAutoSave
    End Sub

    Public Sub StopAutoSave() Implements ISprintFileService.StopAutoSave
    End Sub

    Public Function CheckForAutoSaveRecovery(filePath As String) As Boolean Implements ISprintFileService.CheckForAutoSaveRecovery
        Return _inner.CheckForAutoSaveRecovery(filePath)
    End Function

    Public Function RecoverAutoSave(filePath As String) As SprintProject Implements ISprintFileService.RecoverAutoSave
        Return _inner.RecoverAutoSave(filePath)
    End Function
End Class

''' <summary>
''' Shared set-up: a project service over the file double, and temporary files.
''' </summary>
Friend Module TestSupport

    Friend Function NewProjectService(Optional project As SprintProject = Nothing) As SprintProjectService
        Dim service As New SprintProjectService(New FileServiceWithoutTimer())
        service.CreateProject(If(project, New SprintProject With {.Name = "Test Project"}))
        Return service
    End Function

    Friend Function TempPath(extension As String) As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), $"phantom-sprint-{Guid.NewGuid():N}{extension}")
    End Function

End Module

''' <summary>
''' Answers the dialogs as a user would: each editor runs Edit on the object it is handed (the test
''' fills it in there) and returns its answer; confirmations return Confirm. ConfirmSaveChanges
''' names WPF's MessageBoxResult, which cannot load here: a class of this assembly that
''' implemented it would fail to load, so that one member is left to the program's own
''' SprintDialogService (never called here) and the rest are implemented anew.
''' </summary>
Friend Class FakeDialogService
    Inherits SprintDialogService
    Implements ISprintDialogService

    Public Edit As Func(Of Object, Boolean) = Function(target) True
    Public Confirm As Boolean = True
    Public OpenFilePath As String
    Public SaveFilePath As String
    Public NewProject As SprintProject
    Public ClosureResult As SprintClosureResult
    Public ImportResult As PhantomImportResult
    ''' <summary>The view model the member editor's dialog would show, built as the dialog builds it.</summary>
    Public MemberEditor As TeamMemberDetailViewModel
    Public ReadOnly Messages As New List(Of String)

    Public Shadows Function ShowOpenFileDialog(filter As String) As String Implements ISprintDialogService.ShowOpenFileDialog
        Return OpenFilePath
    End Function

    Public Shadows Function ShowSaveFileDialog(filter As String, defaultFileName As String) As String Implements ISprintDialogService.ShowSaveFileDialog
        Return SaveFilePath
    End Function

    Public Shadows Function ShowConfirmation(title As String, message As String) As Boolean Implements ISprintDialogService.ShowConfirmation
        Return Confirm
    End Function

    Public Shadows Sub ShowMessage(title As String, message As String) Implements ISprintDialogService.ShowMessage
        Messages.Add(message)
    End Sub

    Public Shadows Function ShowNewSprintProjectWizard() As SprintProject Implements ISprintDialogService.ShowNewSprintProjectWizard
        Return NewProject
    End Function

    Public Shadows Function ShowBacklogItemEditor(item As BacklogItem, project As SprintProject) As Boolean Implements ISprintDialogService.ShowBacklogItemEditor
        Return Edit(item)
    End Function

    Public Shadows Function ShowSprintEditor(sprint As Sprint, project As SprintProject) As Boolean Implements ISprintDialogService.ShowSprintEditor
        Return Edit(sprint)
    End Function

    Public Shadows Function ShowSprintClosure(sprint As Sprint, project As SprintProject) As SprintClosureResult Implements ISprintDialogService.ShowSprintClosure
        Return ClosureResult
    End Function

    Public Shadows Function ShowTeamMemberEditor(member As TeamMember, project As SprintProject) As Boolean Implements ISprintDialogService.ShowTeamMemberEditor
        MemberEditor = New TeamMemberDetailViewModel(member, project)
        Return Edit(member)
    End Function

    Public Shadows Function ShowEpicEditor(epic As Epic, project As SprintProject) As Boolean Implements ISprintDialogService.ShowEpicEditor
        Return Edit(epic)
    End Function

    Public Shadows Function ShowImpedimentEditor(impediment As Impediment, project As SprintProject) As Boolean Implements ISprintDialogService.ShowImpedimentEditor
        Return Edit(impediment)
    End Function

    Public Shadows Function ShowPhantomImport(project As SprintProject) As PhantomImportResult Implements ISprintDialogService.ShowPhantomImport
        Return ImportResult
    End Function
End Class
