' Hosts a sprint editing window backed by a SprintDetailViewModel built from the sprint and
' project. Save copies edits back through ApplyToSprint and closes with DialogResult True. Close
' and Cancel close with False.
Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.ViewModels

Namespace Views.Dialogs

Partial Public Class SprintEditorDialog
    Inherits Window

    Public Sub New(sprint As Sprint, project As SprintProject)
        InitializeComponent()
        DataContext = New SprintDetailViewModel(sprint, project)
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' WPF's DragMove throws unless the left button is down, hence this check.
        If e.ChangedButton = MouseButton.Left Then
            DragMove()
        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        Dim vm = TryCast(DataContext, SprintDetailViewModel)
        If vm IsNot Nothing Then
            Try
                vm.ApplyToSprint()
            Catch ex As ArgumentException
                MessageBox.Show(ex.Message, "Check Sprint Details",
                                MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End Try
        End If
        DialogResult = True
    End Sub

End Class

End Namespace
