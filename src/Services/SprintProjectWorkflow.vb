' Runs the shell's save and open flows against an ISprintProjectService, using dialogs for prompts
' and file paths and settings for the recent-projects list. Open first calls ConfirmReplacement,
' which may call Save, so an open can trigger a save of the current project. Save picks between
' SaveProjectAs and SaveProject, and both flows record the resulting file as a recent project.
' Exceptions are shown as a message dialog and reported as a False result, never rethrown.
Imports System.Windows
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Services.Interfaces

Namespace Services
''' <summary>
''' Shared shell workflows for saving and opening projects, including auto-save recovery.
''' </summary>
Public NotInheritable Class SprintProjectWorkflow
    ''' <summary>
    ''' The private constructor stops instances from being created, so callers use only the shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True when it is safe to replace the current in-memory project (Save, Discard, or already clean).
    ''' </summary>
    Public Shared Function ConfirmReplacement(project As ISprintProjectService, dialogs As ISprintDialogService, settings As ISprintSettingsService) As Boolean
        If Not project.HasUnsavedChanges Then Return True
        Dim choice As MessageBoxResult = dialogs.ConfirmSaveChanges()
        If choice = MessageBoxResult.Yes Then
            ' Passing saveAs False means a path prompt appears only if the project has never been
            ' saved; a cancelled prompt or failed save returns False and keeps the current
            ' project.
            Return SprintProjectWorkflow.Save(project, dialogs, settings, False)
        End If
        If choice = MessageBoxResult.No Then Return True
        ' Any other dialog result, such as Cancel, aborts the replacement.
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when no unsaved changes remain after saving. It returns False when no
    ''' project is loaded, the path dialog is cancelled, or an exception occurs.
    ''' </summary>
    Public Shared Function Save(project As ISprintProjectService, dialogs As ISprintDialogService, settings As ISprintSettingsService, Optional saveAs As Boolean = False) As Boolean
        If Not project.IsProjectLoaded Then Return False

        Try
            ' A blank current path means there is no file yet, so the Save As dialog is shown even
            ' when saveAs is False.
            If saveAs OrElse String.IsNullOrWhiteSpace(project.CurrentFilePath) Then
                Dim path As String = dialogs.ShowSaveFileDialog("Sprint Project Files (*.sprint)|*.sprint", project.CurrentProject.Name & ".sprint")
                If String.IsNullOrWhiteSpace(path) Then Return False
                project.SaveProjectAs(path)
            Else
                project.SaveProject()
            End If

            ' CurrentFilePath is read after saving, so the recent entry uses whatever path the
            ' service holds at that point.
            settings.AddRecentProject(project.CurrentFilePath, project.CurrentProject.Name, project.CurrentProject.Methodology.ToString())
            Return Not project.HasUnsavedChanges
        Catch ex As Exception
            dialogs.ShowMessage("Save Failed", $"The project could not be saved.{Environment.NewLine}{ex.Message}")
            Return False
        End Try
    End Function

    Public Shared Function Open(project As ISprintProjectService, dialogs As ISprintDialogService, settings As ISprintSettingsService, filePath As String) As Boolean
        ' If the user cancels or the save fails, the method returns before anything is loaded.
        If Not SprintProjectWorkflow.ConfirmReplacement(project, dialogs, settings) Then Return False

        Try
            Dim fileService As New SprintFileService()
            ' AndAlso skips the recovery prompt when there is no recovery copy; declining recovery
            ' falls through to a normal load.
            If fileService.CheckForAutoSaveRecovery(filePath) AndAlso
               dialogs.ShowConfirmation("Recover Auto-Save", "A newer recovery copy was found. Recover your unsaved changes?") Then
                project.RecoverAutoSave(filePath)
            Else
                project.LoadProject(filePath)
            End If

            settings.AddRecentProject(filePath, project.CurrentProject.Name, project.CurrentProject.Methodology.ToString())
            Return True
        Catch ex As Exception
            dialogs.ShowMessage("Open Failed", $"The project could not be opened.{Environment.NewLine}{ex.Message}")
            Return False
        End Try
    End Function
End Class
End Namespace
