' Declares the dialogs the sprint UI opens: file pickers, confirmations, messages, a new-project
' wizard, editors for items, sprints, members, epics and impediments, sprint closure and Phantom
' import. Each editor receives the project alongside the object it edits and returns Boolean.
' Closure and import return result objects instead.
Imports System.Windows
Imports Phantom_Sprint.Models

Namespace Services.Interfaces

    Public Interface ISprintDialogService
        Function ShowOpenFileDialog(filter As String) As String
        Function ShowSaveFileDialog(filter As String, defaultFileName As String) As String
        Function ShowConfirmation(title As String, message As String) As Boolean
        ''' <summary>
        ''' Returns a MessageBoxResult rather than Boolean, so a caller can tell more than two
        ''' answers apart.
        ''' </summary>
        Function ConfirmSaveChanges() As MessageBoxResult
        Sub ShowMessage(title As String, message As String)
        Function ShowNewSprintProjectWizard() As SprintProject
        Function ShowBacklogItemEditor(item As BacklogItem, project As SprintProject) As Boolean
        Function ShowSprintEditor(sprint As Sprint, project As SprintProject) As Boolean
        Function ShowSprintClosure(sprint As Sprint, project As SprintProject) As SprintClosureResult
        Function ShowTeamMemberEditor(member As TeamMember, project As SprintProject) As Boolean
        Function ShowEpicEditor(epic As Epic, project As SprintProject) As Boolean
        Function ShowImpedimentEditor(impediment As Impediment, project As SprintProject) As Boolean
        Function ShowPhantomImport(project As SprintProject) As PhantomImportResult
    End Interface

End Namespace
