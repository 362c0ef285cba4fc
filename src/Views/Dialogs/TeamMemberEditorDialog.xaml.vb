' Hosts a team member editing window backed by a TeamMemberDetailViewModel. The project is
' optional and is passed through as Nothing when omitted. Save applies edits and closes with True,
' while Close and Cancel close with False.
Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.ViewModels

Namespace Views.Dialogs

Partial Public Class TeamMemberEditorDialog
    Inherits Window

    Public Sub New(member As TeamMember, Optional project As SprintProject = Nothing)
        InitializeComponent()
        DataContext = New TeamMemberDetailViewModel(member, project)
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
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
        Dim vm = TryCast(DataContext, TeamMemberDetailViewModel)
        If vm IsNot Nothing Then
            ' ApplyToMember runs without a Try, so an exception from it leaves DialogResult unset
            ' and the window open.
            vm.ApplyToMember()
        End If
        ' Also reached when DataContext is not the view model, so Save reports True without
        ' applying anything.
        DialogResult = True
    End Sub

End Class

End Namespace
