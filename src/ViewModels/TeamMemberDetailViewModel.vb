' Provides an editable copy of one team member's details for a detail screen, plus read-only lists
' drawn from the project the member belongs to. The constructor copies each editable value out of
' the TeamMember into private fields, so edits made through the properties stay in the view model
' until ApplyToMember writes all of them back at once. When a SprintProject is supplied, the
' constructor also fills the assigned-items, stand-up history and sprint-participation
' collections, and the participation rate reads from that project. Without a project those lists
' stay empty and the rate is 0.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums

Namespace ViewModels
    Public Class TeamMemberDetailViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' The model object being edited; it is read in the constructor and written only by
        ''' ApplyToMember.
        ''' </summary>
        Private ReadOnly _member As TeamMember
        ''' <summary>
        ''' May be Nothing when the view model is built without a project; every project-based
        ''' member checks for that before use.
        ''' </summary>
        Private ReadOnly _project As SprintProject

        ''' <summary>
        ''' Working copies of the member's editable values; they differ from _member until
        ''' ApplyToMember copies them back.
        ''' </summary>
        Private _firstName As String
        Private _lastName As String
        Private _role As TeamRole
        Private _email As String
        Private _avatarPath As String
        Private _isActive As Boolean
        Private _defaultCapacityHours As Double
        Private _notes As String

        Private _assignedItems As ObservableCollection(Of BacklogItem)
        Private _standUpHistory As ObservableCollection(Of StandUpEntry)
        Private _sprintParticipation As ObservableCollection(Of Sprint)

        ''' <summary>
        ''' member must not be Nothing, since its properties are read at once. Null strings on the
        ''' model become String.Empty so bound fields start with empty text rather than null.
        ''' </summary>
        Public Sub New(member As TeamMember, Optional project As SprintProject = Nothing)
            _member = member
            _project = project

            _firstName = If(member.FirstName, String.Empty)
            _lastName = If(member.LastName, String.Empty)
            _role = member.Role
            _email = If(member.Email, String.Empty)
            _avatarPath = If(member.AvatarPath, String.Empty)
            _isActive = member.IsActive
            _defaultCapacityHours = member.DefaultCapacityHours
            _notes = If(member.Notes, String.Empty)

            _assignedItems = New ObservableCollection(Of BacklogItem)()
            _standUpHistory = New ObservableCollection(Of StandUpEntry)()
            _sprintParticipation = New ObservableCollection(Of Sprint)()

            ' The three lists are loaded only here, so later changes to the project are not
            ' reflected in this instance.
            If project IsNot Nothing Then
                LoadAssignedItems()
                LoadStandUpHistory()
                LoadSprintParticipation()
            End If
        End Sub

        Public Property FirstName As String
            Get
                Return _firstName
            End Get
            Set(value As String)
                SetProperty(_firstName, value)
            End Set
        End Property

        Public Property LastName As String
            Get
                Return _lastName
            End Get
            Set(value As String)
                SetProperty(_lastName, value)
            End Set
        End Property

        Public Property Role As TeamRole
            Get
                Return _role
            End Get
            Set(value As TeamRole)
                SetProperty(_role, value)
            End Set
        End Property

        Public Property Email As String
            Get
                Return _email
            End Get
            Set(value As String)
                SetProperty(_email, value)
            End Set
        End Property

        Public Property AvatarPath As String
            Get
                Return _avatarPath
            End Get
            Set(value As String)
                SetProperty(_avatarPath, value)
            End Set
        End Property

        Public Property IsActive As Boolean
            Get
                Return _isActive
            End Get
            Set(value As Boolean)
                SetProperty(_isActive, value)
            End Set
        End Property

        Public Property DefaultCapacityHours As Double
            Get
                Return _defaultCapacityHours
            End Get
            Set(value As Double)
                SetProperty(_defaultCapacityHours, value)
            End Set
        End Property

        Public Property Notes As String
            Get
                Return _notes
            End Get
            Set(value As String)
                SetProperty(_notes, value)
            End Set
        End Property

        Public ReadOnly Property AssignedItems As ObservableCollection(Of BacklogItem)
            Get
                Return _assignedItems
            End Get
        End Property

        Public ReadOnly Property StandUpHistory As ObservableCollection(Of StandUpEntry)
            Get
                Return _standUpHistory
            End Get
        End Property

        Public ReadOnly Property SprintParticipation As ObservableCollection(Of Sprint)
            Get
                Return _sprintParticipation
            End Get
        End Property

        ''' <summary>
        ''' Percentage of distinct stand-up days on which this member has at least one entry. Times
        ''' are dropped with .Date and duplicates removed, so two entries on one day count once.
        ''' Example: entries span 4 distinct dates and the member appears on 3 of them, giving 3 / 4
        ''' * 100 = 75.0. Returns 0.0 with no project or no entries.
        ''' </summary>
        Public ReadOnly Property StandUpParticipationRate As Double
            Get
                If _project Is Nothing OrElse _project.StandUpEntries Is Nothing OrElse _project.StandUpEntries.Count = 0 Then Return 0.0

                Dim totalDays = _project.StandUpEntries.Select(Function(e) e.Date.Date).Distinct().Count()
                Dim memberDays = _project.StandUpEntries.Where(Function(e) e.TeamMemberId = _member.Id).Select(Function(e) e.Date.Date).Distinct().Count()

                If totalDays = 0 Then Return 0.0
                Return CDbl(memberDays) / CDbl(totalDays) * 100.0
            End Get
        End Property

        Private _browseAvatarCommand As RelayCommand
        Public ReadOnly Property BrowseAvatarCommand As RelayCommand
            Get
                If _browseAvatarCommand Is Nothing Then
                    ' The command is created on first access and then reused; its action ignores
                    ' the command parameter.
                    _browseAvatarCommand = New RelayCommand(Sub(param) BrowseAvatar(), Nothing)
                End If
                Return _browseAvatarCommand
            End Get
        End Property

        Private Sub BrowseAvatar()
            Dim dialog As New Microsoft.Win32.OpenFileDialog()
            dialog.Filter = "Image Files (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|All Files (*.*)|*.*"
            dialog.Title = "Select Avatar Image"

            ' ShowDialog returns a nullable Boolean; only an explicit confirmation updates the
            ' path, so cancelling leaves the old avatar in place.
            If dialog.ShowDialog() = True Then
                ' Assigned through the property rather than the field so SetProperty handles the
                ' change like any other edit.
                AvatarPath = dialog.FileName
            End If
        End Sub

        ''' <summary>
        ''' Collects every backlog item whose AssigneeId holds this member's Id; unassigned items
        ''' are skipped by the HasValue check.
        ''' </summary>
        Private Sub LoadAssignedItems()
            _assignedItems.Clear()

            If _project IsNot Nothing Then
                For Each item In _project.Backlog.Where(Function(b) b.AssigneeId.HasValue AndAlso b.AssigneeId.Value = _member.Id)
                    _assignedItems.Add(item)
                Next
            End If
        End Sub

        Private Sub LoadStandUpHistory()
            _standUpHistory.Clear()

            If _project IsNot Nothing AndAlso _project.StandUpEntries IsNot Nothing Then
                ' Keeps at most the ten newest entries for this member, newest first.
                For Each entry In _project.StandUpEntries.Where(Function(e) e.TeamMemberId = _member.Id).OrderByDescending(Function(e) e.Date).Take(10)
                    _standUpHistory.Add(entry)
                Next
            End If
        End Sub

        Private Sub LoadSprintParticipation()
            _sprintParticipation.Clear()

            If _project IsNot Nothing Then
                For Each projectSprint In _project.Sprints
                    ' A sprint counts when at least one backlog item is both scheduled in it and
                    ' assigned to this member; the list keeps the order of _project.Sprints.
                    Dim participated = _project.Backlog.Any(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = projectSprint.Id AndAlso b.AssigneeId.HasValue AndAlso b.AssigneeId.Value = _member.Id)

                    If participated Then
                        _sprintParticipation.Add(projectSprint)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Writes every working copy back onto the model in one step; if this is never called, the
        ''' member keeps its original values.
        ''' </summary>
        Public Sub ApplyToMember()
            _member.FirstName = _firstName
            _member.LastName = _lastName
            _member.Role = _role
            _member.Email = _email
            _member.AvatarPath = _avatarPath
            _member.IsActive = _isActive
            _member.DefaultCapacityHours = _defaultCapacityHours
            _member.Notes = _notes
        End Sub
    End Class
End Namespace
