' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.Models), which cannot be had here.
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models.Enums

Namespace Models

    ''' <summary>
    ''' A planner project as read from a Phantom Planner file.
    ''' </summary>
    Public Class Project
        Public Property Name As String = String.Empty
        Public Property Tasks As New List(Of TaskItem)
        Public Property People As New List(Of Person)
        Public Property Phases As New List(Of Phase)
        Public Property Tags As New List(Of String)
    End Class

    Public Class TaskItem
        Public Property Id As Guid = Guid.NewGuid()
        Public Property Title As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Status As TaskStatus
        Public Property Priority As TaskPriority = TaskPriority.Important
        Public Property PhaseId As Guid
        Public Property AssigneeIds As New List(Of Guid)
        Public Property CreatedDate As Date = Date.Today
        Public Property StartDate As Date?
        Public Property DueDate As Date?
        Public Property CompletedDate As Date?
        Public Property EstimatedHours As Double?
        Public Property ActualHours As Double?
        Public Property Tags As New List(Of String)
        Public Property SubTasks As New List(Of SubTask)
    End Class

    Public Class Person
        Public Property Id As Guid = Guid.NewGuid()
        Public Property FirstName As String = String.Empty
        Public Property LastName As String = String.Empty
        Public Property Email As String = String.Empty
        Public Property AvatarPath As String = String.Empty
        Public Property Role As String = String.Empty
        Public Property IsActive As Boolean = True
        Public Property Tags As New List(Of String)
    End Class

    Public Class Phase
        Public Property Id As Guid = Guid.NewGuid()
        Public Property Name As String = String.Empty
        Public Property Color As String
        Public Property StartDate As Date?
        Public Property EndDate As Date?
    End Class

    ''' <summary>
    ''' A checklist step of a task or backlog item; each new one gets its own Id.
    ''' </summary>
    Public Class SubTask
        Inherits ObservableObject

        Private _id As Guid = Guid.NewGuid()
        Private _title As String = String.Empty
        Private _isCompleted As Boolean
        Private _sortOrder As Integer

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

        Public Property IsCompleted As Boolean
            Get
                Return _isCompleted
            End Get
            Set(value As Boolean)
                SetProperty(_isCompleted, value)
            End Set
        End Property

        Public Property SortOrder As Integer
            Get
                Return _sortOrder
            End Get
            Set(value As Integer)
                SetProperty(_sortOrder, value)
            End Set
        End Property
    End Class

End Namespace
