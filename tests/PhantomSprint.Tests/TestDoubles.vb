Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.Services.Interfaces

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
