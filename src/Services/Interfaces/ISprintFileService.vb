' Declares converting a sprint project to and from a string, saving and loading it by file path,
' and a timed auto-save. StartAutoSave takes the project, path and interval up front and pairs
' with StopAutoSave. It has an AutoSaved event and per-path recovery checks.
Imports Phantom_Sprint.Models

Namespace Services.Interfaces

    Public Interface ISprintFileService
        Function SerializeProject(project As SprintProject) As String
        Function DeserializeProject(json As String) As SprintProject
        Function SaveToFile(project As SprintProject, filePath As String) As Boolean
        Function LoadFromFile(filePath As String) As SprintProject
        Sub StartAutoSave(project As SprintProject, filePath As String, intervalMinutes As Integer)
        Sub StopAutoSave()
        Function CheckForAutoSaveRecovery(filePath As String) As Boolean
        Function RecoverAutoSave(filePath As String) As SprintProject
        Event AutoSaved As EventHandler
    End Interface

End Namespace
