' Records one retrospective as a change-notifying object that points at its sprint by Guid and
' groups RetroItem entries into three ObservableCollections, one per discussion category. Scalar
' fields and whole-collection replacements go through SetProperty, while items added to an
' existing collection are announced by the collection itself. Nothing in the class moves items
' between categories or checks that an action item is marked actionable.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Helpers

Namespace Models

    ''' <summary>
    ''' Captures the team's retrospective for a completed sprint.
    ''' Each instance belongs to a specific sprint.
    ''' </summary>
    Public Class SprintRetrospective
        Inherits ObservableObject

        Private _id As Guid = Guid.NewGuid()
        ''' <summary>
        ''' A plain Guid, so it stays Guid.Empty until a sprint is assigned.
        ''' </summary>
        Private _sprintId As Guid
        ''' <summary>
        ''' Defaults to the construction date at midnight.
        ''' </summary>
        Private _date As DateTime = DateTime.Today
        Private _wentWell As New ObservableCollection(Of RetroItem)
        Private _toImprove As New ObservableCollection(Of RetroItem)
        ''' <summary>
        ''' Action items use the same RetroItem type, and placing an item here does not set its
        ''' IsActionable flag.
        ''' </summary>
        Private _actionItems As New ObservableCollection(Of RetroItem)
        Private _notes As String = String.Empty
        ''' <summary>
        ''' Nullable, so an unrecorded mood is distinct from any number; the setter accepts any
        ''' Integer without a range check.
        ''' </summary>
        Private _teamMood As Integer?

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

        ''' <summary>
        ''' Brackets escape the VB keyword Date so it can serve as the property name.
        ''' </summary>
        Public Property [Date] As DateTime
            Get
                Return _date
            End Get
            Set(value As DateTime)
                SetProperty(_date, value)
            End Set
        End Property

        Public Property WentWell As ObservableCollection(Of RetroItem)
            Get
                Return _wentWell
            End Get
            Set(value As ObservableCollection(Of RetroItem))
                SetProperty(_wentWell, value)
            End Set
        End Property

        Public Property ToImprove As ObservableCollection(Of RetroItem)
            Get
                Return _toImprove
            End Get
            Set(value As ObservableCollection(Of RetroItem))
                SetProperty(_toImprove, value)
            End Set
        End Property

        Public Property ActionItems As ObservableCollection(Of RetroItem)
            Get
                Return _actionItems
            End Get
            Set(value As ObservableCollection(Of RetroItem))
                SetProperty(_actionItems, value)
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

        ''' <summary>Team mood rating. Nothing if not recorded.</summary>
        Public Property TeamMood As Integer?
            Get
                Return _teamMood
            End Get
            Set(value As Integer?)
                SetProperty(_teamMood, value)
            End Set
        End Property

    End Class

End Namespace
