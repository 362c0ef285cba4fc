' Sprint closure dialog whose steps are driven by a SprintClosureViewModel built from the sprint
' and project. Complete asks the view model for a SprintClosureResult and stores it before
' returning True, so the result can be read from ClosureResult after ShowDialog. Close and cancel
' return False and leave ClosureResult as Nothing.
Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.ViewModels

Namespace Views.Dialogs
''' <summary>
''' Dialog for guiding users through the sprint completion and closure workflow.
''' </summary>
Partial Public Class SprintClosureDialog
    Inherits Window

    ''' <summary>
    ''' Stays Nothing until Complete is clicked while the expected view model is the DataContext.
    ''' </summary>
    Private _closureResult As SprintClosureResult

    Public ReadOnly Property ClosureResult As SprintClosureResult
        Get
            Return _closureResult
        End Get
    End Property

    Public Sub New(sprint As Sprint, project As SprintProject)
        InitializeComponent()
        DataContext = New SprintClosureViewModel(sprint, project)
    End Sub

#Region "Event Handlers"

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If (e.ChangedButton <> MouseButton.Left) Then Return
        DragMove()
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub CompleteButton_Click(sender As Object, e As RoutedEventArgs)
        Dim vm As SprintClosureViewModel = TryCast(DataContext, SprintClosureViewModel)
        If (vm IsNot Nothing) Then
            ' Built at the moment of completion, so it reflects the choices held in the view model
            ' at that point.
            _closureResult = vm.BuildClosureResult()
        End If
        Me.DialogResult = True
    End Sub

#End Region

End Class
End Namespace
