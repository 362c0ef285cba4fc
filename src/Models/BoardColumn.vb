' Describes one column of a task board: a name, the item status it represents, an optional
' work-in-progress limit, a display order and a color. Each column gets a fresh Guid on creation,
' and every setter goes through the inherited SetProperty. Items belong to a column only through a
' shared status value.
Imports Phantom_Planner.Helpers
Imports Phantom_Sprint.Models.Enums

Namespace Models
    Public Class BoardColumn
        Inherits ObservableObject

        Public Sub New()
            _id = Guid.NewGuid()
        End Sub

        Private _id As Guid
        Private _name As String = String.Empty
        ''' <summary>
        ''' MappedStatus has no initializer, so a new column starts at the enum's zero value until
        ''' it is assigned.
        ''' </summary>
        Private _mappedStatus As SprintItemStatus
        Private _wipLimit As Integer?
        Private _sortOrder As Integer
        Private _color As String = String.Empty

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

        Public Property MappedStatus As SprintItemStatus
            Get
                Return _mappedStatus
            End Get
            Set(value As SprintItemStatus)
                SetProperty(_mappedStatus, value)
            End Set
        End Property

        ''' <summary>
        ''' WipLimit is nullable: Nothing means no limit is set, which is distinct from a limit of
        ''' 0.
        ''' </summary>
        Public Property WipLimit As Integer?
            Get
                Return _wipLimit
            End Get
            Set(value As Integer?)
                SetProperty(_wipLimit, value)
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

        Public Property Color As String
            Get
                Return _color
            End Get
            Set(value As String)
                SetProperty(_color, value)
            End Set
        End Property

    End Class
End Namespace
