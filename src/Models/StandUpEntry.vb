' Stores one person's stand-up report as a change-notifying object tied to a sprint and a team
' member by Guid, with three free-text answers and an absence flag. Every property writes through
' SetProperty, and the class holds no derived values or checks, so one entry per member, sprint
' and day is not enforced here.
Imports Phantom_Planner.Helpers

Namespace Models

    ''' <summary>
    ''' A single team member's stand-up report for a given sprint and date.
    ''' </summary>
    Public Class StandUpEntry
        Inherits ObservableObject

        Private _id As Guid = Guid.NewGuid()
        ''' <summary>
        ''' Both links are plain Guids and stay Guid.Empty until assigned.
        ''' </summary>
        Private _sprintId As Guid
        Private _teamMemberId As Guid
        ''' <summary>
        ''' Unlike the retrospective and impediment dates, this has no default and stays
        ''' DateTime.MinValue until set.
        ''' </summary>
        Private _date As DateTime
        Private _yesterday As String = String.Empty
        Private _today As String = String.Empty
        Private _blockers As String = String.Empty
        ''' <summary>
        ''' IsAbsent does not clear the three text answers, which keep whatever was entered.
        ''' </summary>
        Private _isAbsent As Boolean

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set(value As Guid)
                SetProperty(_id, value)
            End Set
        End Property

        Public Property SprintId As Guid
            Get
                Return _sprintId
            End Get
            Set(value As Guid)
                SetProperty(_sprintId, value)
            End Set
        End Property

        Public Property TeamMemberId As Guid
            Get
                Return _teamMemberId
            End Get
            Set(value As Guid)
                SetProperty(_teamMemberId, value)
            End Set
        End Property

        ''' <summary>
        ''' Bracketed because Date is a VB keyword.
        ''' </summary>
        Public Property [Date] As DateTime
            Get
                Return _date
            End Get
            Set(value As DateTime)
                SetProperty(_date, value)
            End Set
        End Property

        Public Property Yesterday As String
            Get
                Return _yesterday
            End Get
            Set(value As String)
                SetProperty(_yesterday, value)
            End Set
        End Property

        ''' <summary>
        ''' A free-text answer that only shares its name with DateTime.Today.
        ''' </summary>
        Public Property Today As String
            Get
                Return _today
            End Get
            Set(value As String)
                SetProperty(_today, value)
            End Set
        End Property

        Public Property Blockers As String
            Get
                Return _blockers
            End Get
            Set(value As String)
                SetProperty(_blockers, value)
            End Set
        End Property

        Public Property IsAbsent As Boolean
            Get
                Return _isAbsent
            End Get
            Set(value As Boolean)
                SetProperty(_isAbsent, value)
            End Set
        End Property

    End Class

End Namespace
