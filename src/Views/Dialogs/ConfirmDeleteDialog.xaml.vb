' Borderless confirmation for a delete. The caller passes a type label and a name, which are shown
' in the title and body. After ShowDialog the caller reads DialogResult, where True means the user
' chose delete.
Imports System.Windows
Imports System.Windows.Input

Namespace Views.Dialogs
''' <summary>
''' Reusable confirmation dialog for deletion operations.
''' </summary>
Partial Public Class ConfirmDeleteDialog
    Inherits Window

    Public Sub New(entityType As String, entityName As String)
        InitializeComponent()
        ' The title reads, for example, "Delete Sprint" when entityType is "Sprint".
        TitleText.Text = $"Delete {entityType}"
        EntityTypeText.Text = entityType
        EntityNameText.Text = entityName
    End Sub

#Region "Event Handlers"

    ''' <summary>
    ''' Allows dragging the borderless window.
    ''' </summary>
    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        DragMove()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub Delete_Click(sender As Object, e As RoutedEventArgs)
        ' Setting DialogResult already ends a modal window, so Close here only matters if the
        ' window was not shown with ShowDialog.
        DialogResult = True
        Close()
    End Sub

#End Region

End Class
End Namespace
