' Modal shell for a PhantomImportViewModel supplied by the caller, who keeps the reference. Import
' runs the view model's import command from the click handler. It then closes with True unless the
' view model reports that it was cancelled. Cancel closes with False without touching the view
' model.
Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Sprint.ViewModels

Namespace Views.Dialogs
''' <summary>
''' Modal dialog for exploring and importing Phantom Planning projects.
''' </summary>
Partial Public Class PhantomImportDialog
    Inherits Window

    Public Sub New(viewModel As PhantomImportViewModel)
        InitializeComponent()
        DataContext = viewModel
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        DragMove()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub Import_Click(sender As Object, e As RoutedEventArgs)
        Dim vm As PhantomImportViewModel = TryCast(DataContext, PhantomImportViewModel)
        ' Execute is called only when CanExecute allows it, and no parameter is passed.
        If (vm IsNot Nothing AndAlso vm.ImportCommand.CanExecute(Nothing)) Then
            vm.ImportCommand.Execute(Nothing)
        End If

        ' WasCancelled is read after the command call returns; while it is True the dialog stays
        ' open.
        If (vm IsNot Nothing AndAlso Not vm.WasCancelled) Then
            DialogResult = True
            Close()
        End If
    End Sub

End Class
End Namespace
