' Editor for an Impediment that binds to the live object through an ImpedimentEditorContext, which
' also carries the project's team members and sprints for the selection lists. The constructor
' takes a snapshot of the eight editable fields before binding can change them. Cancel or the
' close button restores those values and returns False. Save keeps the edits as long as the title
' is not blank.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Phantom_Planner.Models.Enums
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums

Namespace Views.Dialogs
''' <summary>
''' Dialog for editing an impediment's details including title, description, status, priority, and assignment.
''' </summary>
Partial Public Class ImpedimentEditorDialog
    Inherits Window

    ''' <summary>
    ''' Edited in place through binding; the snapshot fields below let cancel undo those edits.
    ''' </summary>
    Private ReadOnly _impediment As Impediment
    Private ReadOnly _originalTitle As String
    Private ReadOnly _originalDescription As String
    Private ReadOnly _originalStatus As ImpedimentStatus
    Private ReadOnly _originalPriority As TaskPriority
    ''' <summary>
    ''' These three IDs are nullable, and a value of Nothing is restored as Nothing on cancel.
    ''' </summary>
    Private ReadOnly _originalRaisedById As Nullable(Of Guid)
    Private ReadOnly _originalAssignedToId As Nullable(Of Guid)
    Private ReadOnly _originalSprintId As Nullable(Of Guid)
    Private ReadOnly _originalResolutionNotes As String

    Public Sub New(impediment As Impediment, project As SprintProject)
        InitializeComponent()
        _impediment = impediment
        _originalTitle = impediment.Title
        _originalDescription = impediment.Description
        _originalStatus = impediment.Status
        _originalPriority = impediment.Priority
        _originalRaisedById = impediment.RaisedById
        _originalAssignedToId = impediment.AssignedToId
        _originalSprintId = impediment.SprintId
        _originalResolutionNotes = impediment.ResolutionNotes

        ' The priority choices come from the TaskPriority enum values, not from the project.
        PriorityComboBox.ItemsSource = System.Enum.GetValues(GetType(TaskPriority))

        ' Populate ComboBoxes with data from the project
        Dim teamMembers As List(Of TeamMember) = project.TeamMembers.ToList()
        ' ToList copies the project collections into new lists, so the choices offered are fixed
        ' when the dialog opens.
        Dim sprints As List(Of Sprint) = project.Sprints.ToList()

        Dim context As New ImpedimentEditorContext With {
            .Impediment = impediment,
            .TeamMembers = teamMembers,
            .Sprints = sprints
        }

        ' Bindings reach the impediment through the context's Impediment property, and reach the
        ' choice lists through TeamMembers and Sprints.
        Me.DataContext = context
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        ' With a blank or whitespace title the click does nothing, and the dialog stays open with
        ' no message.
        If (Not String.IsNullOrWhiteSpace(_impediment.Title)) Then
            Me.DialogResult = True
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        ' Each property is set back on its own from its snapshot, so the order of these
        ' assignments does not matter.
        _impediment.Title = _originalTitle
        _impediment.Description = _originalDescription
        _impediment.Status = _originalStatus
        _impediment.Priority = _originalPriority
        _impediment.RaisedById = _originalRaisedById
        _impediment.AssignedToId = _originalAssignedToId
        _impediment.SprintId = _originalSprintId
        _impediment.ResolutionNotes = _originalResolutionNotes
        Me.DialogResult = False
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If (e.ClickCount <> 2) Then
            DragMove()
        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        ' Closing from the title bar reverts exactly as cancel does.
        CancelButton_Click(sender, e)
    End Sub

End Class

''' <summary>
''' Context object holding data needed for the Impediment Editor dialog.
''' </summary>
Public Class ImpedimentEditorContext
    ''' <summary>
    ''' A plain holder with no change notification; all three properties are set once, in the dialog
    ''' constructor.
    ''' </summary>
    Public Property Impediment As Impediment
    Public Property TeamMembers As List(Of TeamMember)
    Public Property Sprints As List(Of Sprint)
End Class
End Namespace
