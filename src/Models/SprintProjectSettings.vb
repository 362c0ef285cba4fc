' Holds per-project preferences as a change-notifying object with eleven stored properties and no
' derived values. Every setter writes through SetProperty, and the field initializers define a
' fresh project's behaviour: stand-up and impediment tracking, rollover, status reset and the
' dashboard velocity display on, pair programming off, a dollar sign, a month-first date format, a
' board view and a sprint naming pattern. The class only stores these values; acting on them is
' left to callers.
Imports Phantom_Planner.Helpers

Namespace Models

    ''' <summary>
    ''' Per-project configuration settings.
    ''' </summary>
    Public Class SprintProjectSettings
        Inherits ObservableObject

        ''' <summary>
        ''' The settings object carries its own Guid, separate from the project's Id.
        ''' </summary>
        Private _id As Guid = Guid.NewGuid()
        Private _currency As String = "$"
        ''' <summary>
        ''' A .NET custom date format string; with this default the month comes first, month and day
        ''' take two digits each, and the year takes four.
        ''' </summary>
        Private _dateFormat As String = "MM/dd/yyyy"
        Private _enableStandUpTracking As Boolean = True
        Private _enableImpedimentTracking As Boolean = True
        ''' <summary>
        ''' Left at the Boolean default of False, unlike the other feature flags here.
        ''' </summary>
        Private _enablePairProgramming As Boolean
        Private _autoRolloverIncomplete As Boolean = True
        ''' <summary>
        ''' Defaults to True independently of AutoRolloverIncomplete; the two flags are stored
        ''' separately and either can be set alone.
        ''' </summary>
        Private _rolloverResetStatus As Boolean = True
        Private _showVelocityOnDashboard As Boolean = True
        ''' <summary>
        ''' Stored as free text rather than an enum, so any string is accepted, including an unknown
        ''' view name.
        ''' </summary>
        Private _defaultBoardView As String = "Board"
        ''' <summary>
        ''' The {n} token is kept literally; nothing in this class substitutes a number into it.
        ''' </summary>
        Private _sprintNamingPattern As String = "Sprint {n}"

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set(value As Guid)
                SetProperty(_id, value)
            End Set
        End Property

        Public Property Currency As String
            Get
                Return _currency
            End Get
            Set(value As String)
                ' Any string is accepted here, including an empty one.
                SetProperty(_currency, value)
            End Set
        End Property

        Public Property DateFormat As String
            Get
                Return _dateFormat
            End Get
            Set(value As String)
                SetProperty(_dateFormat, value)
            End Set
        End Property

        Public Property EnableStandUpTracking As Boolean
            Get
                Return _enableStandUpTracking
            End Get
            Set(value As Boolean)
                SetProperty(_enableStandUpTracking, value)
            End Set
        End Property

        Public Property EnableImpedimentTracking As Boolean
            Get
                Return _enableImpedimentTracking
            End Get
            Set(value As Boolean)
                SetProperty(_enableImpedimentTracking, value)
            End Set
        End Property

        Public Property EnablePairProgramming As Boolean
            Get
                Return _enablePairProgramming
            End Get
            Set(value As Boolean)
                SetProperty(_enablePairProgramming, value)
            End Set
        End Property

        ''' <summary>When True, incomplete stories auto-roll to next sprint on closure.</summary>
        Public Property AutoRolloverIncomplete As Boolean
            Get
                Return _autoRolloverIncomplete
            End Get
            Set(value As Boolean)
                SetProperty(_autoRolloverIncomplete, value)
            End Set
        End Property

        ''' <summary>When True, rolled-over items have their status reset.</summary>
        Public Property RolloverResetStatus As Boolean
            Get
                Return _rolloverResetStatus
            End Get
            Set(value As Boolean)
                SetProperty(_rolloverResetStatus, value)
            End Set
        End Property

        Public Property ShowVelocityOnDashboard As Boolean
            Get
                Return _showVelocityOnDashboard
            End Get
            Set(value As Boolean)
                SetProperty(_showVelocityOnDashboard, value)
            End Set
        End Property

        Public Property DefaultBoardView As String
            Get
                Return _defaultBoardView
            End Get
            Set(value As String)
                SetProperty(_defaultBoardView, value)
            End Set
        End Property

        Public Property SprintNamingPattern As String
            Get
                Return _sprintNamingPattern
            End Get
            Set(value As String)
                SetProperty(_sprintNamingPattern, value)
            End Set
        End Property

    End Class

End Namespace
