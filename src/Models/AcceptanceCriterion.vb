' Models one acceptance criterion: a description, a met flag and a sort position. Each new
' instance gets a fresh Guid, and every setter goes through the inherited SetProperty.
Imports Phantom_Planner.Helpers

Namespace Models
    Public Class AcceptanceCriterion
        Inherits ObservableObject

        Public Sub New()
            ' The Id is generated per instance here. A loader that sets Id afterwards replaces it.
            _id = Guid.NewGuid()
        End Sub

        Private _id As Guid
        Private _description As String = String.Empty
        Private _isMet As Boolean
        Private _sortOrder As Integer

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set(value As Guid)
                SetProperty(_id, value)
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

        Public Property IsMet As Boolean
            Get
                Return _isMet
            End Get
            Set(value As Boolean)
                SetProperty(_isMet, value)
            End Set
        End Property

        ''' <summary>
        ''' SortOrder is stored as given. Nothing in this class keeps values unique or contiguous.
        ''' </summary>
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
