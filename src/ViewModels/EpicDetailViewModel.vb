' Lets a user edit one epic's fields on private copies taken in the constructor, and writes them
' back to that same epic object only when Save runs. The constructor also fills three read-only
' summaries once from the project service's current project: the child backlog items, their counts
' per status, and their counts per sprint. Save and Cancel both raise RequestClose, and WasSaved
' tells the listener which one closed the view. Save is enabled only while Name holds
' non-whitespace text, which is the same rule ValidateProperty reports.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
    ''' <summary>
    ''' ViewModel for displaying and editing an Epic's details, including
    ''' child backlog items and sprint distribution.
    ''' </summary>
    Public Class EpicDetailViewModel
        Inherits ViewModelBase

        Private ReadOnly _projectService As ISprintProjectService
        ''' <summary>
        ''' OnSave writes the edits back into this instance, and LoadChildData matches children
        ''' against its Id.
        ''' </summary>
        Private ReadOnly _epic As Epic
        ''' <summary>
        ''' This stays False until OnSave runs, so a view closed any other way reports WasSaved as
        ''' False.
        ''' </summary>
        Private _saved As Boolean = False

        ''' <summary>
        ''' Raised when the ViewModel requests the window to close.
        ''' </summary>
        Public Event RequestClose As EventHandler

        ' ── Editable Properties ───────────────────────────────

        Private _name As String
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                SetProperty(_name, value)
            End Set
        End Property

        Private _description As String
        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                SetProperty(_description, value)
            End Set
        End Property

        Private _status As EpicStatus
        Public Property Status As EpicStatus
            Get
                Return _status
            End Get
            Set(value As EpicStatus)
                SetProperty(_status, value)
            End Set
        End Property

        Private _targetRelease As String
        Public Property TargetRelease As String
            Get
                Return _targetRelease
            End Get
            Set(value As String)
                SetProperty(_targetRelease, value)
            End Set
        End Property

        Private _startDate As Date?
        Public Property StartDate As Date?
            Get
                Return _startDate
            End Get
            Set(value As Date?)
                SetProperty(_startDate, value)
            End Set
        End Property

        Private _targetDate As Date?
        Public Property TargetDate As Date?
            Get
                Return _targetDate
            End Get
            Set(value As Date?)
                SetProperty(_targetDate, value)
            End Set
        End Property

        Private _color As String
        Public Property Color As String
            Get
                Return _color
            End Get
            Set(value As String)
                SetProperty(_color, value)
            End Set
        End Property

        ' ── Child Collections (read-only, populated from project) ─

        Private _childItems As New ObservableCollection(Of BacklogItem)
        ''' <summary>
        ''' LoadChildData adds to the backing field directly, so filling this during construction
        ''' never goes through this setter.
        ''' </summary>
        Public Property ChildItems As ObservableCollection(Of BacklogItem)
            Get
                Return _childItems
            End Get
            Set(value As ObservableCollection(Of BacklogItem))
                SetProperty(_childItems, value)
            End Set
        End Property

        Private _itemsByStatus As New ObservableCollection(Of StatusBreakdown)
        Public Property ItemsByStatus As ObservableCollection(Of StatusBreakdown)
            Get
                Return _itemsByStatus
            End Get
            Set(value As ObservableCollection(Of StatusBreakdown))
                SetProperty(_itemsByStatus, value)
            End Set
        End Property

        Private _sprintDistribution As New ObservableCollection(Of SprintDistributionEntry)
        Public Property SprintDistribution As ObservableCollection(Of SprintDistributionEntry)
            Get
                Return _sprintDistribution
            End Get
            Set(value As ObservableCollection(Of SprintDistributionEntry))
                SetProperty(_sprintDistribution, value)
            End Set
        End Property

        ' ── Commands ──────────────────────────────────────────

        Private _saveCommand As RelayCommand
        Public ReadOnly Property SaveCommand As RelayCommand
            Get
                ' The command is created on first access, and its can-execute test repeats the
                ' rule in ValidateProperty: a Name of Nothing, empty or only spaces disables Save.
                If _saveCommand Is Nothing Then _saveCommand = New RelayCommand(AddressOf OnSave, Function(param) Not String.IsNullOrWhiteSpace(Name))
                Return _saveCommand
            End Get
        End Property

        Private _cancelCommand As RelayCommand
        Public ReadOnly Property CancelCommand As RelayCommand
            Get
                If _cancelCommand Is Nothing Then _cancelCommand = New RelayCommand(AddressOf OnCancel)
                Return _cancelCommand
            End Get
        End Property

        ''' <summary>
        ''' Returns True if the user saved changes, False if cancelled.
        ''' </summary>
        Public ReadOnly Property WasSaved As Boolean
            Get
                ' The flag is meaningful once RequestClose has been raised; before that it is
                ' always False.
                Return _saved
            End Get
        End Property

        ''' <summary>
        ''' Creates the ViewModel, populating editable properties from the
        ''' given epic and loading read-only child data.
        ''' </summary>
        Public Sub New(epic As Epic, projectService As ISprintProjectService)
            ' The epic must not be Nothing, because its members are read right away. The copies go
            ' into backing fields rather than properties, so setting them up raises no property
            ' notifications.
            _projectService = projectService
            _epic = epic

            ' Shadow-copy editable properties so cancel is clean
            _name = epic.Name
            _description = epic.Description
            _status = epic.Status
            _targetRelease = epic.TargetRelease
            _startDate = epic.StartDate
            _targetDate = epic.TargetDate
            _color = epic.Color

            ' Load child data from the project
            LoadChildData()
        End Sub

        ''' <summary>
        ''' The edits are copied onto the Epic instance the caller passed in, so the caller sees
        ''' them in place. Nothing here sends them through the project service.
        ''' </summary>
        Private Sub OnSave()
            ' Write editable properties back to the model
            _epic.Name = _name
            _epic.Description = _description
            _epic.Status = _status
            _epic.TargetRelease = _targetRelease
            _epic.StartDate = _startDate
            _epic.TargetDate = _targetDate
            _epic.Color = _color

            ' The flag is set before the event is raised, so a handler that reads WasSaved sees
            ' True.
            _saved = True
            RaiseEvent RequestClose(Me, EventArgs.Empty)
        End Sub

        Private Sub OnCancel()
            ' The epic was never touched while editing, so cancelling only needs to record the
            ' outcome and close.
            _saved = False
            RaiseEvent RequestClose(Me, EventArgs.Empty)
        End Sub

        Private Sub LoadChildData()
            ' When no project is loaded, all three collections stay empty and the view still
            ' opens.
            If Not _projectService.IsProjectLoaded Then Return

            Dim project = _projectService.CurrentProject

            ' Find all backlog items linked to this epic
            Dim childItems = project.Backlog.Where(Function(b) b.EpicId.HasValue AndAlso b.EpicId.Value = _epic.Id).ToList()

            For Each b In childItems
                _childItems.Add(b)
            Next

            ' Group by status
            Dim byStatus = childItems.GroupBy(Function(b) b.Status).OrderBy(Function(g) g.Key)
            For Each g In byStatus
                _itemsByStatus.Add(New StatusBreakdown() With {
                    .Status = g.Key,
                    .Count = g.Count()
                })
            Next

            ' Group items with sprint assignments by sprint
            Dim bySprint = childItems.Where(Function(b) b.SprintId.HasValue).GroupBy(Function(b) b.SprintId.Value)
            For Each g In bySprint
                ' A sprint id that isn't in project.Sprints is shown as "Unknown". Each missing id
                ' gets its own "Unknown" entry, so the same name can appear more than once.
                Dim sprint = project.Sprints.FirstOrDefault(Function(s) s.Id = g.Key)
                _sprintDistribution.Add(New SprintDistributionEntry() With {
                    .SprintName = If(sprint IsNot Nothing, sprint.Name, "Unknown"),
                    .ItemCount = g.Count()
                })
            Next
        End Sub

        Protected Overrides Function ValidateProperty(propertyName As String) As String
            ' Only Name is validated. Every other property, and a non-blank Name, returns Nothing,
            ' meaning no error.
            If propertyName = NameOf(Name) AndAlso String.IsNullOrWhiteSpace(Name) Then
                Return "Epic name is required."
            End If
            Return Nothing
        End Function
    End Class
End Namespace
