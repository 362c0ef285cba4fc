' Models one retrospective entry as a change-notifying object whose six properties each write
' through SetProperty. The same type serves every retrospective category, with IsActionable and
' IsCompleted as flags rather than separate classes.
Imports Phantom_Planner.Helpers

Namespace Models

    ''' <summary>
    ''' Represents an item discussed during the sprint retrospective.
    ''' Used in the "What went well / What to improve / Action items" framework.
    ''' </summary>
    Public Class RetroItem
        Inherits ObservableObject

        ''' <summary>
        ''' Each new item gets its own Guid unless Id is reassigned.
        ''' </summary>
        Private _id As Guid = Guid.NewGuid()
        Private _text As String = String.Empty
        ''' <summary>
        ''' Starts at zero; the setter stores any Integer without a range check.
        ''' </summary>
        Private _votes As Integer
        ''' <summary>
        ''' Nothing when no author is recorded.
        ''' </summary>
        Private _authorId As Guid?
        Private _isActionable As Boolean
        ''' <summary>
        ''' Independent of IsActionable, so nothing stops IsCompleted being True on an item that is
        ''' not actionable.
        ''' </summary>
        Private _isCompleted As Boolean

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set(value As Guid)
                SetProperty(_id, value)
            End Set
        End Property

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                SetProperty(_text, value)
            End Set
        End Property

        Public Property Votes As Integer
            Get
                Return _votes
            End Get
            Set(value As Integer)
                SetProperty(_votes, value)
            End Set
        End Property

        Public Property AuthorId As Guid?
            Get
                Return _authorId
            End Get
            Set(value As Guid?)
                SetProperty(_authorId, value)
            End Set
        End Property

        Public Property IsActionable As Boolean
            Get
                Return _isActionable
            End Get
            Set(value As Boolean)
                SetProperty(_isActionable, value)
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

    End Class

End Namespace
