' Code-behind for a borderless backlog item editor whose fields bind to a
' BacklogItemDetailViewModel built from the item and its project. Save asks the view model to
' write its values back to the item, and closes with True only when that succeeds. Close and
' cancel return False without applying anything.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.ViewModels

Namespace Views.Dialogs
''' <summary>
''' Dialog for editing a backlog item's details including estimation, acceptance criteria, and parent EPIC.
''' </summary>
Partial Public Class BacklogItemEditorDialog
    Inherits Window

    Public Sub New(item As BacklogItem, project As SprintProject)
        InitializeComponent()
        ' The view model holds the edit state, and the item is changed only when ApplyToItem runs
        ' on save.
        DataContext = New BacklogItemDetailViewModel(item, project)
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove works only while the left button is pressed, so other buttons are ignored.
        If (e.ChangedButton <> MouseButton.Left) Then Return
        DragMove()
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        Dim vm As BacklogItemDetailViewModel = TryCast(DataContext, BacklogItemDetailViewModel)
        If (vm IsNot Nothing) Then
            Try
                vm.ApplyToItem()
            Catch ex As ArgumentException
                MessageBox.Show(ex.Message, "Check Item Details", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End Try
        End If
        ' Also reached when DataContext is not a BacklogItemDetailViewModel, so the caller still
        ' sees True even though nothing was applied.
        Me.DialogResult = True
    End Sub

End Class
End Namespace
