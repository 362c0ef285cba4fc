' Defines the main work item of the planner: a story or similar entry with status, priority,
' estimates, dates and links. Each new item gets a fresh Guid and today's date as its creation
' date. Related records such as epic, sprint, assignees and impediment are held only as nullable
' Guid ids, not as object references. Every setter goes through the inherited SetProperty. The two
' child collections are observable, while Tags is a plain list.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Sprint.Models.Enums

Namespace Models
    Public Class BacklogItem
        Inherits ObservableObject

        Public Sub New()
            _id = Guid.NewGuid()
            ' Date.Today carries a midnight time component, so CreatedDate compares by day only.
            _createdDate = Date.Today
        End Sub

        Private _id As Guid
        Private _title As String = String.Empty
        Private _description As String = String.Empty
        ''' <summary>
        ''' New items default to a user story in Backlog status with Important priority until the
        ''' caller changes them.
        ''' </summary>
        Private _itemType As BacklogItemType = BacklogItemType.UserStory
        Private _status As SprintItemStatus = SprintItemStatus.Backlog
        Private _priority As TaskPriority = TaskPriority.Important
        ''' <summary>
        ''' Nullable numbers keep "not estimated" apart from an explicit zero. For example,
        ''' StoryPoints of Nothing differs from StoryPoints of 0.
        ''' </summary>
        Private _storyPoints As Integer?
        Private _businessValue As Integer?
        Private _epicId As Guid?
        Private _sprintId As Guid?
        Private _assigneeId As Guid?
        Private _pairAssigneeId As Guid?
        ''' <summary>
        ''' Both child collections start empty rather than Nothing, so a new item can have criteria
        ''' or subtasks added without first creating the collection.
        ''' </summary>
        Private _acceptanceCriteria As New ObservableCollection(Of AcceptanceCriterion)
        Private _subTasks As New ObservableCollection(Of SubTask)
        ''' <summary>
        ''' A List(Of String) raises no collection-change events, so adding or removing tags in
        ''' place does not notify bindings. Only assigning a new list goes through SetProperty.
        ''' </summary>
        Private _tags As New List(Of String)
        Private _createdDate As Date
        Private _dueDate As Date?
        Private _startedDate As Date?
        Private _completedDate As Date?
        Private _estimatedHours As Double?
        Private _actualHours As Double?
        Private _rolloverCount As Integer
        Private _originalSprintId As Guid?
        Private _blockedReason As String = String.Empty
        Private _linkedImpedimentId As Guid?
        Private _sortOrder As Integer
        Private _color As String = String.Empty
        Private _sourcePhantomTaskId As Guid?

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set(value As Guid)
                SetProperty(_id, value)
            End Set
        End Property

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                SetProperty(_title, value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                SetProperty(_description, value)
            End Set
        End Property

        Public Property ItemType As BacklogItemType
            Get
                Return _itemType
            End Get
            Set(value As BacklogItemType)
                SetProperty(_itemType, value)
            End Set
        End Property

        ''' <summary>
        ''' Status defaults to Backlog. A board column matches items through its MappedStatus of the
        ''' same enum type.
        ''' </summary>
        Public Property Status As SprintItemStatus
            Get
                Return _status
            End Get
            Set(value As SprintItemStatus)
                SetProperty(_status, value)
            End Set
        End Property

        Public Property Priority As TaskPriority
            Get
                Return _priority
            End Get
            Set(value As TaskPriority)
                SetProperty(_priority, value)
            End Set
        End Property

        ''' <summary>
        ''' StoryPoints is the per-item figure that point totals such as BurndownEntry's would be
        ''' drawn from. A value of Nothing contributes no number of its own.
        ''' </summary>
        Public Property StoryPoints As Integer?
            Get
                Return _storyPoints
            End Get
            Set(value As Integer?)
                SetProperty(_storyPoints, value)
            End Set
        End Property

        Public Property BusinessValue As Integer?
            Get
                Return _businessValue
            End Get
            Set(value As Integer?)
                SetProperty(_businessValue, value)
            End Set
        End Property

        ''' <summary>
        ''' EpicId holds the Id of an Epic. If the epic is removed, this id is not cleared by this
        ''' class.
        ''' </summary>
        Public Property EpicId As Guid?
            Get
                Return _epicId
            End Get
            Set(value As Guid?)
                SetProperty(_epicId, value)
            End Set
        End Property

        Public Property SprintId As Guid?
            Get
                Return _sprintId
            End Get
            Set(value As Guid?)
                SetProperty(_sprintId, value)
            End Set
        End Property

        Public Property AssigneeId As Guid?
            Get
                Return _assigneeId
            End Get
            Set(value As Guid?)
                SetProperty(_assigneeId, value)
            End Set
        End Property

        ''' <summary>
        ''' PairAssigneeId is independent of AssigneeId. No check here stops both from holding the
        ''' same id.
        ''' </summary>
        Public Property PairAssigneeId As Guid?
            Get
                Return _pairAssigneeId
            End Get
            Set(value As Guid?)
                SetProperty(_pairAssigneeId, value)
            End Set
        End Property

        Public Property AcceptanceCriteria As ObservableCollection(Of AcceptanceCriterion)
            Get
                Return _acceptanceCriteria
            End Get
            Set(value As ObservableCollection(Of AcceptanceCriterion))
                SetProperty(_acceptanceCriteria, value)
            End Set
        End Property

        Public Property SubTasks As ObservableCollection(Of SubTask)
            Get
                Return _subTasks
            End Get
            Set(value As ObservableCollection(Of SubTask))
                SetProperty(_subTasks, value)
            End Set
        End Property

        Public Property Tags As List(Of String)
            Get
                Return _tags
            End Get
            Set(value As List(Of String))
                SetProperty(_tags, value)
            End Set
        End Property

        Public Property CreatedDate As Date
            Get
                Return _createdDate
            End Get
            Set(value As Date)
                SetProperty(_createdDate, value)
            End Set
        End Property

        ''' <summary>
        ''' DueDate, StartedDate and CompletedDate are all optional. This class does not enforce any
        ''' order between them or against CreatedDate.
        ''' </summary>
        Public Property DueDate As Date?
            Get
                Return _dueDate
            End Get
            Set(value As Date?)
                SetProperty(_dueDate, value)
            End Set
        End Property

        Public Property StartedDate As Date?
            Get
                Return _startedDate
            End Get
            Set(value As Date?)
                SetProperty(_startedDate, value)
            End Set
        End Property

        Public Property CompletedDate As Date?
            Get
                Return _completedDate
            End Get
            Set(value As Date?)
                SetProperty(_completedDate, value)
            End Set
        End Property

        Public Property EstimatedHours As Double?
            Get
                Return _estimatedHours
            End Get
            Set(value As Double?)
                SetProperty(_estimatedHours, value)
            End Set
        End Property

        Public Property ActualHours As Double?
            Get
                Return _actualHours
            End Get
            Set(value As Double?)
                SetProperty(_actualHours, value)
            End Set
        End Property

        ''' <summary>
        ''' RolloverCount is a plain counter that starts at zero. Any increment happens outside this
        ''' class.
        ''' </summary>
        Public Property RolloverCount As Integer
            Get
                Return _rolloverCount
            End Get
            Set(value As Integer)
                SetProperty(_rolloverCount, value)
            End Set
        End Property

        ''' <summary>
        ''' OriginalSprintId is kept separately from SprintId, so it can still hold an earlier
        ''' sprint's id after SprintId changes.
        ''' </summary>
        Public Property OriginalSprintId As Guid?
            Get
                Return _originalSprintId
            End Get
            Set(value As Guid?)
                SetProperty(_originalSprintId, value)
            End Set
        End Property

        ''' <summary>
        ''' BlockedReason defaults to an empty string rather than Nothing, so text checks need no
        ''' null test.
        ''' </summary>
        Public Property BlockedReason As String
            Get
                Return _blockedReason
            End Get
            Set(value As String)
                SetProperty(_blockedReason, value)
            End Set
        End Property

        Public Property LinkedImpedimentId As Guid?
            Get
                Return _linkedImpedimentId
            End Get
            Set(value As Guid?)
                SetProperty(_linkedImpedimentId, value)
            End Set
        End Property

        ''' <summary>
        ''' SortOrder is not validated. Ordering among items depends on the values the callers
        ''' assign.
        ''' </summary>
        Public Property SortOrder As Integer
            Get
                Return _sortOrder
            End Get
            Set(value As Integer)
                SetProperty(_sortOrder, value)
            End Set
        End Property

        Public Property Color As String
            Get
                Return _color
            End Get
            Set(value As String)
                SetProperty(_color, value)
            End Set
        End Property

        ''' <summary>Original Phantom task this was converted from (if any).</summary>
        Public Property SourcePhantomTaskId As Guid?
            Get
                Return _sourcePhantomTaskId
            End Get
            Set(value As Guid?)
                SetProperty(_sourcePhantomTaskId, value)
            End Set
        End Property

    End Class
End Namespace
