' Editor for an Epic that binds its controls straight to the live object, so every edit lands on
' the epic immediately. The constructor takes a snapshot of each editable field first. Cancel and
' the close button copy those values back before returning False, while save accepts the current
' state as it is.
Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums

Namespace Views.Dialogs
''' <summary>
''' Dialog for editing an EPIC's details including timeline and status.
''' </summary>
Partial Public Class EpicEditorDialog
    Inherits Window

    ''' <summary>
    ''' Edited in place through data binding; the fields below hold its values as they were when the
    ''' dialog opened.
    ''' </summary>
    Private ReadOnly _epic As Epic
    Private ReadOnly _originalName As String
    Private ReadOnly _originalDescription As String
    Private ReadOnly _originalStatus As EpicStatus
    Private ReadOnly _originalTargetRelease As String
    Private ReadOnly _originalStartDate As Nullable(Of Date)
    Private ReadOnly _originalTargetDate As Nullable(Of Date)
    Private ReadOnly _originalColor As String

    Public Sub New(epic As Epic, project As SprintProject)
        InitializeComponent()
        _epic = epic
        _originalName = epic.Name
        _originalDescription = epic.Description
        _originalStatus = epic.Status
        _originalTargetRelease = epic.TargetRelease
        _originalStartDate = epic.StartDate
        _originalTargetDate = epic.TargetDate
        _originalColor = epic.Color
        ' Binding to the epic itself means save needs no separate apply step.
        DataContext = epic
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        ' A blank or whitespace name leaves DialogResult unset, so the dialog stays open and shows
        ' no message.
        If (Not String.IsNullOrWhiteSpace(_epic.Name)) Then
            Me.DialogResult = True
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        ' Restores the seven snapshotted fields; any epic property not captured in the constructor
        ' keeps its edited value.
        _epic.Name = _originalName
        _epic.Description = _originalDescription
        _epic.Status = _originalStatus
        _epic.TargetRelease = _originalTargetRelease
        _epic.StartDate = _originalStartDate
        _epic.TargetDate = _originalTargetDate
        _epic.Color = _originalColor
        Me.DialogResult = False
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Double-clicks on the title bar skip DragMove.
        If (e.ClickCount <> 2) Then
            DragMove()
        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        ' Closing from the title bar takes the same revert path as cancel.
        CancelButton_Click(sender, e)
    End Sub

End Class
End Namespace
