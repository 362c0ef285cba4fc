' Models a sprint as a change-notifying object with stored fields plus derived read-only
' properties. Velocity and CompletionPercentage are computed from the point fields, and IsActive
' from Status, so the setters for those inputs raise extra notifications for the derived names
' whenever SetProperty reports a change. DaysRemaining is computed from the current date on each
' read. Backlog items and the retrospective are referenced by Guid only.
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models.Enums

Namespace Models

    ''' <summary>
    ''' Represents a time-boxed iteration (sprint) in the project.
    ''' Contains its own velocity tracking, burndown history, and capacity info.
    ''' </summary>
    Public Class Sprint
        Inherits ObservableObject

        Private _id As Guid = Guid.NewGuid()
        Private _name As String = String.Empty
        Private _goal As String = String.Empty
        ''' <summary>
        ''' Zero until assigned; nothing here derives it from Name or from other sprints.
        ''' </summary>
        Private _sprintNumber As Integer
        ''' <summary>
        ''' StartDate and EndDate stay at DateTime.MinValue until set, which makes DaysRemaining 0
        ''' for an unconfigured sprint.
        ''' </summary>
        Private _startDate As DateTime
        Private _endDate As DateTime
        Private _status As Enums.SprintStatus = Enums.SprintStatus.Planning
        Private _plannedCapacity As Double
        Private _committedPoints As Integer
        Private _completedPoints As Integer
        Private _itemIds As New List(Of Guid)
        Private _retrospectiveId As Guid?
        Private _reviewNotes As String = String.Empty
        Private _dailyBurndown As New List(Of BurndownEntry)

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

        Public Property Goal As String
            Get
                Return _goal
            End Get
            Set(value As String)
                SetProperty(_goal, value)
            End Set
        End Property

        Public Property SprintNumber As Integer
            Get
                Return _sprintNumber
            End Get
            Set(value As Integer)
                SetProperty(_sprintNumber, value)
            End Set
        End Property

        Public Property StartDate As DateTime
            Get
                Return _startDate
            End Get
            Set(value As DateTime)
                SetProperty(_startDate, value)
            End Set
        End Property

        Public Property EndDate As DateTime
            Get
                Return _endDate
            End Get
            Set(value As DateTime)
                SetProperty(_endDate, value)
            End Set
        End Property

        Public Property Status As Enums.SprintStatus
            Get
                Return _status
            End Get
            Set(value As Enums.SprintStatus)
                ' IsActive is derived from the status, so its listeners are told only when the
                ' status actually changed.
                If SetProperty(_status, value) Then
                    OnPropertyChanged(NameOf(IsActive))
                End If
            End Set
        End Property

        ''' <summary>Team capacity in hours for this sprint.</summary>
        Public Property PlannedCapacity As Double
            Get
                Return _plannedCapacity
            End Get
            Set(value As Double)
                SetProperty(_plannedCapacity, value)
            End Set
        End Property

        ''' <summary>Points committed at sprint planning.</summary>
        Public Property CommittedPoints As Integer
            Get
                Return _committedPoints
            End Get
            Set(value As Integer)
                ' CompletionPercentage divides by this value, so it is refreshed alongside it.
                If SetProperty(_committedPoints, value) Then
                    OnPropertyChanged(NameOf(CompletionPercentage))
                End If
            End Set
        End Property

        ''' <summary>Points completed by end of sprint.</summary>
        Public Property CompletedPoints As Integer
            Get
                Return _completedPoints
            End Get
            Set(value As Integer)
                ' Velocity and CompletionPercentage both read the completed points, so both are
                ' notified after a real change.
                If SetProperty(_completedPoints, value) Then
                    OnPropertyChanged(NameOf(Velocity))
                    OnPropertyChanged(NameOf(CompletionPercentage))
                End If
            End Set
        End Property

        ''' <summary>IDs of backlog items assigned to this sprint.</summary>
        Public Property ItemIds As List(Of Guid)
            Get
                Return _itemIds
            End Get
            Set(value As List(Of Guid))
                ' Replacing the list notifies through SetProperty; adding or removing ids in place
                ' does not.
                SetProperty(_itemIds, value)
            End Set
        End Property

        Public Property RetrospectiveId As Guid?
            Get
                Return _retrospectiveId
            End Get
            Set(value As Guid?)
                SetProperty(_retrospectiveId, value)
            End Set
        End Property

        Public Property ReviewNotes As String
            Get
                Return _reviewNotes
            End Get
            Set(value As String)
                SetProperty(_reviewNotes, value)
            End Set
        End Property

        Public Property DailyBurndown As List(Of BurndownEntry)
            Get
                Return _dailyBurndown
            End Get
            Set(value As List(Of BurndownEntry))
                ' Starts empty; entries added to the existing list in place raise no notification
                ' from Sprint.
                SetProperty(_dailyBurndown, value)
            End Set
        End Property

        ''' <summary>Computed velocity for this sprint (completed points).</summary>
        Public ReadOnly Property Velocity As Integer
            Get
                ' Mirrors CompletedPoints; the CompletedPoints setter raises the change
                ' notification for this name.
                Return _completedPoints
            End Get
        End Property

        ''' <summary>Days remaining in the sprint.</summary>
        Public ReadOnly Property DaysRemaining As Integer
            Get
                ' TimeSpan.Days truncates partial days, so an EndDate at midnight four days ahead
                ' gives 4, and one at a later hour today gives 0.
                Dim remaining = (_endDate - DateTime.Today).Days
                ' A past end date gives a negative difference, which is clamped: an EndDate three
                ' days ago yields -3 and returns 0.
                Return Math.Max(0, remaining)
            End Get
        End Property

        Public ReadOnly Property IsActive As Boolean
            Get
                ' Only Active counts; Planning and any other status give False.
                Return _status = Enums.SprintStatus.Active
            End Get
        End Property

        Public ReadOnly Property CompletionPercentage As Double
            Get
                ' Guards the division, so no committed points yields 0 rather than the Infinity or
                ' NaN that dividing doubles by zero would give.
                If _committedPoints = 0 Then Return 0
                ' Computed in Double: 13 completed of 20 committed gives 0.65 * 100 = 65. There is
                ' no upper cap, so 25 of 20 gives 125.
                Return CDbl(_completedPoints) / CDbl(_committedPoints) * 100
            End Get
        End Property

    End Class

End Namespace
