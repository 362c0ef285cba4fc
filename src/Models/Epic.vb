' Models an epic, the grouping that backlog items point to through their EpicId. It holds a name,
' description, lifecycle status, target release, optional start and target dates, a color and
' tags. Each new epic gets a fresh Guid, and every setter goes through the inherited SetProperty.
Imports Phantom_Planner.Helpers
Imports Phantom_Sprint.Models.Enums

Namespace Models
    Public Class Epic
        Inherits ObservableObject

        Public Sub New()
            ' The Guid is created here, so an epic has a usable Id before any item links to it.
            ' Assigning Id later breaks items that still hold the old value.
            _id = Guid.NewGuid()
        End Sub

        Private _id As Guid
        Private _name As String = String.Empty
        Private _description As String = String.Empty
        ''' <summary>
        ''' New epics start in Proposed status until changed.
        ''' </summary>
        Private _status As EpicStatus = EpicStatus.Proposed
        Private _targetRelease As String = String.Empty
        Private _startDate As Date?
        Private _targetDate As Date?
        Private _color As String = String.Empty
        Private _tags As New List(Of String)

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set(value As Guid)
                SetProperty(_id, value)
            End Set
        End Property

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                SetProperty(_name, value)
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

        Public Property Status As EpicStatus
            Get
                Return _status
            End Get
            Set(value As EpicStatus)
                SetProperty(_status, value)
            End Set
        End Property

        ''' <summary>
        ''' TargetRelease is free text, not a reference to another record, and it defaults to an
        ''' empty string.
        ''' </summary>
        Public Property TargetRelease As String
            Get
                Return _targetRelease
            End Get
            Set(value As String)
                SetProperty(_targetRelease, value)
            End Set
        End Property

        ''' <summary>
        ''' Both dates are optional, and this class does not check that StartDate comes before
        ''' TargetDate.
        ''' </summary>
        Public Property StartDate As Date?
            Get
                Return _startDate
            End Get
            Set(value As Date?)
                SetProperty(_startDate, value)
            End Set
        End Property

        Public Property TargetDate As Date?
            Get
                Return _targetDate
            End Get
            Set(value As Date?)
                SetProperty(_targetDate, value)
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

        ''' <summary>
        ''' Tags is a plain List, as on BacklogItem. Changes made in place raise no notification,
        ''' and only replacing the list goes through SetProperty.
        ''' </summary>
        Public Property Tags As List(Of String)
            Get
                Return _tags
            End Get
            Set(value As List(Of String))
                SetProperty(_tags, value)
            End Set
        End Property

    End Class
End Namespace
