' Declares the owner of the open sprint project. It creates, loads, recovers auto-saves, saves and
' closes the project, and exposes the active sprint, file path and unsaved state. Sprint lifecycle
' and item assignment operations address sprints and items by Guid rather than by object. Events
' announce load, save, close, sprint start and completion, and dirty-state changes.
Imports Phantom_Sprint.Models

Namespace Services.Interfaces

    Public Interface ISprintProjectService
        ReadOnly Property CurrentProject As SprintProject
        ReadOnly Property IsProjectLoaded As Boolean
        ReadOnly Property HasUnsavedChanges As Boolean
        ReadOnly Property ActiveSprint As Sprint
        ReadOnly Property CurrentFilePath As String

        Sub CreateProject(project As SprintProject)
        Sub LoadProject(filePath As String)
        Sub RecoverAutoSave(filePath As String)
        Sub SaveProject()
        Sub SaveProjectAs(filePath As String)
        Sub CloseProject()

        Function CreateSprint(name As String, goal As String, startDate As Date, endDate As Date) As Sprint
        Sub StartSprint(sprintId As Guid)
        ''' <summary>
        ''' Takes the same SprintClosureResult type that ISprintDialogService.ShowSprintClosure
        ''' returns.
        ''' </summary>
        Sub CompleteSprint(sprintId As Guid, closureResult As SprintClosureResult)
        Sub CancelSprint(sprintId As Guid)

        Sub AssignItemToSprint(itemId As Guid, sprintId As Guid)
        Sub RemoveItemFromSprint(itemId As Guid)
        Sub RollOverItem(itemId As Guid, targetSprintId As Guid, resetStatus As Boolean)

        Sub MarkDirty()

        Event ProjectLoaded As EventHandler
        Event ProjectSaved As EventHandler
        Event ProjectClosed As EventHandler
        Event SprintStarted As EventHandler
        Event SprintCompleted As EventHandler
        Event DirtyStateChanged As EventHandler
    End Interface

End Namespace
