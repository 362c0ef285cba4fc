' Borderless wizard shell for creating a project. All wizard state lives in the
' NewSprintProjectWizardViewModel set as DataContext. The buttons only set DialogResult: Create
' returns True, and close or cancel return False.
Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Sprint.ViewModels

Namespace Views.Dialogs
''' <summary>
''' Wizard dialog for creating a new Sprint and Agile project.
''' </summary>
Partial Public Class NewSprintProjectWizardDialog
    Inherits Window

    Public Sub New()
        InitializeComponent()
        DataContext = New NewSprintProjectWizardViewModel()
    End Sub

#Region "Event Handlers"

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Only a left-button press starts a drag, since DragMove needs that button held down.
        If (e.ChangedButton <> MouseButton.Left) Then Return
        DragMove()
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub CreateButton_Click(sender As Object, e As RoutedEventArgs)
        ' No check is made here before returning True.
        Me.DialogResult = True
    End Sub

#End Region

End Class
End Namespace
