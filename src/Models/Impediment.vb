' Holds one impediment as a change-notifying model: every property writes its private field
' through SetProperty inherited from ObservableObject, so bound views can observe edits. Links to
' the sprint, the people involved and the affected items are kept as Guid values rather than
' object references, so resolving them against the project's collections is left to the caller. No
' property depends on another: changing Status does not touch ResolvedDate or ResolutionNotes, so
' callers closing an impediment must set those themselves.
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models.Enums

Namespace Models

    ''' <summary>
    ''' Represents an impediment blocking sprint progress.
    ''' Raised by team members, can affect sprint items.
    ''' </summary>
    Public Class Impediment
        Inherits ObservableObject

        ''' <summary>
        ''' Each new instance gets its own Guid, which changes only if Id is assigned afterwards.
        ''' </summary>
        Private _id As Guid = Guid.NewGuid()
        Private _title As String = String.Empty
        Private _description As String = String.Empty
        ''' <summary>
        ''' New impediments start with Open status and High priority.
        ''' </summary>
        Private _status As Enums.ImpedimentStatus = Enums.ImpedimentStatus.Open
        Private _priority As TaskPriority = TaskPriority.High
        ''' <summary>
        ''' Captured when the object is constructed: the current local date, with the time at
        ''' midnight.
        ''' </summary>
        Private _raisedDate As DateTime = DateTime.Today
        ''' <summary>
        ''' Stays Nothing until a resolution date is recorded.
        ''' </summary>
        Private _resolvedDate As DateTime?
        Private _raisedById As Guid?
        Private _assignedToId As Guid?
        Private _sprintId As Guid?
        ''' <summary>
        ''' Starts as an empty list rather than Nothing; adding ids to it in place bypasses the
        ''' setter, so only replacing the whole list goes through SetProperty.
        ''' </summary>
        Private _affectedItemIds As New List(Of Guid)
        Private _resolutionNotes As String = String.Empty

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

        Public Property Status As Enums.ImpedimentStatus
            Get
                Return _status
            End Get
            Set(value As Enums.ImpedimentStatus)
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

        Public Property RaisedDate As DateTime
            Get
                Return _raisedDate
            End Get
            Set(value As DateTime)
                SetProperty(_raisedDate, value)
            End Set
        End Property

        Public Property ResolvedDate As DateTime?
            Get
                Return _resolvedDate
            End Get
            Set(value As DateTime?)
                SetProperty(_resolvedDate, value)
            End Set
        End Property

        Public Property RaisedById As Guid?
            Get
                Return _raisedById
            End Get
            Set(value As Guid?)
                SetProperty(_raisedById, value)
            End Set
        End Property

        Public Property AssignedToId As Guid?
            Get
                Return _assignedToId
            End Get
            Set(value As Guid?)
                SetProperty(_assignedToId, value)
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

        Public Property AffectedItemIds As List(Of Guid)
            Get
                Return _affectedItemIds
            End Get
            Set(value As List(Of Guid))
                ' Assigning Nothing here is accepted, so readers of AffectedItemIds cannot assume
                ' a list exists after this setter has run.
                SetProperty(_affectedItemIds, value)
            End Set
        End Property

        Public Property ResolutionNotes As String
            Get
                Return _resolutionNotes
            End Get
            Set(value As String)
                SetProperty(_resolutionNotes, value)
            End Set
        End Property

    End Class

End Namespace
