' Wraps WPF file pickers, message boxes and the project's modal dialogs behind
' ISprintDialogService, so callers get plain results such as a path, a Boolean, a built object, or
' Nothing when the user cancels. Every custom dialog is owned by the application's main window and
' shown modally, so each call blocks until the user closes it. Editor dialogs receive the model
' object and the project and report only whether the user accepted. SprintExportWorkflow pairs a
' save picker with a caller-supplied writer and reports write failures in a message box.
Imports System.Windows
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Services.Interfaces
Imports Phantom_Sprint.Views.Dialogs
Imports Phantom_Sprint.ViewModels

Namespace Services

    ''' <summary>
    ''' Implements File and Dialog Services for Sprint Project.
    ''' </summary>
    Public Class SprintDialogService
        Implements ISprintDialogService

        Public Function ShowOpenFileDialog(filter As String) As String Implements ISprintDialogService.ShowOpenFileDialog
            Dim dialog As New Microsoft.Win32.OpenFileDialog()
            dialog.Filter = filter
            dialog.Title = "Open Sprint Project"

            ' ShowDialog returns a Nullable Boolean, and comparing it with True means that
            ' anything other than acceptance returns Nothing instead of a path.
            If dialog.ShowDialog() = True Then
                Return dialog.FileName
            End If

            Return Nothing
        End Function

        Public Function ShowSaveFileDialog(filter As String, defaultFileName As String) As String Implements ISprintDialogService.ShowSaveFileDialog
            Dim dialog As New Microsoft.Win32.SaveFileDialog()
            dialog.Filter = filter
            dialog.Title = "Save Sprint Project"
            ' When defaultFileName is Nothing, the picker is prefilled with Untitled.sprint.
            dialog.FileName = If(defaultFileName, "Untitled.sprint")

            If dialog.ShowDialog() = True Then
                Return dialog.FileName
            End If

            Return Nothing
        End Function

        Public Function ShowConfirmation(title As String, message As String) As Boolean Implements ISprintDialogService.ShowConfirmation
            ' Only an explicit Yes gives True, and any other result gives False.
            Return MessageBox.Show(message, title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
        End Function

        Public Sub ShowMessage(title As String, message As String) Implements ISprintDialogService.ShowMessage
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Information)
        End Sub

        ''' <summary>
        ''' Returns the raw MessageBoxResult so callers can tell Yes, No and Cancel apart, which a
        ''' Boolean could not carry.
        ''' </summary>
        Public Function ConfirmSaveChanges() As MessageBoxResult Implements ISprintDialogService.ConfirmSaveChanges
            Return MessageBox.Show(
                "Save changes to the current project before continuing?",
                "Unsaved Changes",
                MessageBoxButton.YesNoCancel,
                MessageBoxImage.Warning)
        End Function

        Public Function ShowNewSprintProjectWizard() As SprintProject Implements ISprintDialogService.ShowNewSprintProjectWizard
            ' Setting Owner keeps the modal dialog above the main window while it is open.
            Dim dialog As New NewSprintProjectWizardDialog() With {
                .Owner = Application.Current.MainWindow
            }

            If dialog.ShowDialog() = True Then
                ' The project is built from the dialog's DataContext only after acceptance. If
                ' that context is not the expected view model, the method returns Nothing just as
                ' on cancel.
                Dim vm = TryCast(dialog.DataContext, NewSprintProjectWizardViewModel)
                If vm IsNot Nothing Then
                    Return vm.BuildProject()
                End If
            End If

            Return Nothing
        End Function

        Public Function ShowBacklogItemEditor(item As BacklogItem, project As SprintProject) As Boolean Implements ISprintDialogService.ShowBacklogItemEditor
            Dim dialog As New BacklogItemEditorDialog(item, project) With {
                .Owner = Application.Current.MainWindow
            }
            ' A Nothing or False dialog result both convert to False, so True means only that the
            ' user accepted the editor.
            Return dialog.ShowDialog() = True
        End Function

        Public Function ShowSprintEditor(sprint As Sprint, project As SprintProject) As Boolean Implements ISprintDialogService.ShowSprintEditor
            Dim dialog As New SprintEditorDialog(sprint, project) With {
                .Owner = Application.Current.MainWindow
            }
            Return dialog.ShowDialog() = True
        End Function

        Public Function ShowSprintClosure(sprint As Sprint, project As SprintProject) As SprintClosureResult Implements ISprintDialogService.ShowSprintClosure
            Dim dialog As New SprintClosureDialog(sprint, project) With {
                .Owner = Application.Current.MainWindow
            }
            If dialog.ShowDialog() = True Then
                ' The closure result is read from the dialog only after acceptance, and a cancel
                ' returns Nothing, so callers must check before using it.
                Return dialog.ClosureResult
            End If

            Return Nothing
        End Function

        Public Function ShowTeamMemberEditor(member As TeamMember, project As SprintProject) As Boolean Implements ISprintDialogService.ShowTeamMemberEditor
            Dim dialog As New TeamMemberEditorDialog(member, project) With {
                .Owner = Application.Current.MainWindow
            }
            Return dialog.ShowDialog() = True
        End Function

        Public Function ShowEpicEditor(epic As Epic, project As SprintProject) As Boolean Implements ISprintDialogService.ShowEpicEditor
            Dim dialog As New EpicEditorDialog(epic, project) With {
                .Owner = Application.Current.MainWindow
            }
            Return dialog.ShowDialog() = True
        End Function

        Public Function ShowImpedimentEditor(impediment As Impediment, project As SprintProject) As Boolean Implements ISprintDialogService.ShowImpedimentEditor
            Dim dialog As New ImpedimentEditorDialog(impediment, project) With {
                .Owner = Application.Current.MainWindow
            }
            Return dialog.ShowDialog() = True
        End Function

        Public Function ShowPhantomImport(project As SprintProject) As PhantomImportResult Implements ISprintDialogService.ShowPhantomImport
            ' Builds a separate project service over a new file service and registers the given
            ' project with it through CreateProject. The import view model then works through that
            ' service rather than through any service the caller holds.
            Dim projectService As New SprintProjectService(New SprintFileService())
            projectService.CreateProject(project)

            Dim viewModel As New PhantomImportViewModel(projectService)
            Dim dialog As New PhantomImportDialog(viewModel) With {
                .Owner = Application.Current.MainWindow
            }

            Try
                If dialog.ShowDialog() = True Then
                    ' The result carries only the confirmation flag, and a cancel returns Nothing
                    ' instead of an unconfirmed result.
                    Return New PhantomImportResult() With {.Confirmed = True}
                End If

                Return Nothing
            Finally
                ' The Finally block closes the temporary project on every path, including cancel
                ' and exceptions thrown while the dialog runs.
                projectService.CloseProject()
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Helper for Export Functionality. Displays a save dialog
    ''' and calls the provided export function if the user confirms.
    ''' </summary>
    Public NotInheritable Class SprintExportWorkflow
        ''' <summary>
        ''' The private constructor prevents instances, leaving the shared Export method as the only
        ''' entry point.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Export Functionality. Displays a save dialog
        ''' and calls the provided export function if the user confirms.
        ''' </summary>
        ''' <param name="defaultName">Default filename in the dialog.</param>
        ''' <param name="filter">File type filter for the export dialog.</param>
        ''' <param name="write">Callback that runs with the chosen output path.</param>
        Public Shared Sub Export(defaultName As String, filter As String, write As Action(Of String))
            Dim dialog As New Microsoft.Win32.SaveFileDialog() With {
                .FileName = defaultName,
                .Filter = filter
            }

            ' A cancelled picker returns here before the writer runs, so nothing is written.
            If dialog.ShowDialog() <> True Then
                Return
            End If

            Try
                ' Exceptions from the writer are caught and shown to the user instead of
                ' propagating, so the caller cannot tell a failed export from a successful one.
                write(dialog.FileName)
            Catch ex As Exception
                MessageBox.Show(
                    $"The report could not be exported.{Environment.NewLine}{ex.Message}",
                    "Export Failed",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
            End Try
        End Sub

    End Class

End Namespace
