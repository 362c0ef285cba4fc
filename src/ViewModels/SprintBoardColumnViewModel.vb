' Represents one board column: it wraps a BoardColumn, holds the backlog items shown in it, and
' exposes the item count, story point total and WIP-limit status. The edit, move and block
' commands are received from the owner and shared, not created here. Move targets are all other
' columns whose mapped status differs from this column's. The counts are computed on each read but
' raise no change on their own, so whoever changes Items must call RefreshCounts.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services

Namespace ViewModels
    ''' <summary>
    ''' ViewModel representing a single column in the Sprint Board Kanban view.
    ''' Encapsulates BoardColumn and the sprint BacklogItems assigned to it.
    ''' Shared commands are passed in from the owning SprintBoardViewModel
    ''' rather than duplicated per-column.
    ''' </summary>
    Public Class SprintBoardColumnViewModel
        Inherits ViewModelBase

        Private ReadOnly _column As BoardColumn
        ''' <summary>
        ''' Starts empty so the counts read 0 before the owner assigns or fills the collection.
        ''' </summary>
        Private _items As ObservableCollection(Of BacklogItem) = New ObservableCollection(Of BacklogItem)()
        Private ReadOnly _editItemCommand As RelayCommand
        Private ReadOnly _moveItemToStatusCommand As RelayCommand
        Private ReadOnly _blockItemCommand As RelayCommand
        Private ReadOnly _availableTargetStatuses As ObservableCollection(Of BoardColumn)
        Private _isDropTarget As Boolean

        ''' <summary>
        ''' Creates a new SprintBoardColumnViewModel wired to shared commands
        ''' owned by SprintBoardViewModel.
        ''' </summary>
        Public Sub New(column As BoardColumn,
                       editCommand As RelayCommand,
                       moveCommand As RelayCommand,
                       blockCommand As RelayCommand,
                       allColumns As IEnumerable(Of BoardColumn))
            _column = column
            _editItemCommand = editCommand
            _moveItemToStatusCommand = moveCommand
            _blockItemCommand = blockCommand
            ' Computed once at construction. For example, with To Do, In Progress and Done
            ' columns, the In Progress column offers To Do and Done. Two columns sharing a status
            ' exclude each other, and allColumns must not be Nothing.
            _availableTargetStatuses = New ObservableCollection(Of BoardColumn)(allColumns.Where(Function(c) c.MappedStatus <> column.MappedStatus))
        End Sub

        Public ReadOnly Property ColumnId() As Guid
            Get
                Return _column.Id
            End Get
        End Property

        Public ReadOnly Property ColumnName() As String
            Get
                Return _column.Name
            End Get
        End Property

        Public ReadOnly Property MappedStatus() As SprintItemStatus
            Get
                Return _column.MappedStatus
            End Get
        End Property

        Public ReadOnly Property WipLimit() As Integer?
            Get
                Return _column.WipLimit
            End Get
        End Property

        Public ReadOnly Property IsOverWipLimit() As Boolean
            Get
                ' A missing limit or a limit of 0 means no limit. With a limit of 3, four items
                ' are over the limit and exactly three are not.
                Return _column.WipLimit.HasValue AndAlso _column.WipLimit.Value <> 0 AndAlso _items.Count > _column.WipLimit.Value
            End Get
        End Property

        Public ReadOnly Property ItemCount() As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public ReadOnly Property TotalStoryPoints() As Integer
            Get
                ' Items without story points are skipped. For example, items worth 2, 5 and
                ' Nothing total 7.
                Return _items.Where(Function(item) item.StoryPoints.HasValue).Sum(Function(item) item.StoryPoints.GetValueOrDefault())
            End Get
        End Property

        Public Property Items() As ObservableCollection(Of BacklogItem)
            Get
                Return _items
            End Get
            Set(value As ObservableCollection(Of BacklogItem))
                ' Replacing the collection raises a change for Items only; the counts still need
                ' RefreshCounts.
                SetProperty(_items, value)
            End Set
        End Property

        Public ReadOnly Property EditItemCommand() As RelayCommand
            Get
                Return _editItemCommand
            End Get
        End Property

        Public ReadOnly Property MoveItemToStatusCommand() As RelayCommand
            Get
                Return _moveItemToStatusCommand
            End Get
        End Property

        Public ReadOnly Property BlockItemCommand() As RelayCommand
            Get
                Return _blockItemCommand
            End Get
        End Property

        ''' <summary>
        ''' Columns with a different mapped status, offered as move targets.
        ''' </summary>
        Public ReadOnly Property AvailableTargetStatuses() As ObservableCollection(Of BoardColumn)
            Get
                Return _availableTargetStatuses
            End Get
        End Property

        ''' <summary>
        ''' Visual feedback flag — true when a drag hovers over this column.
        ''' </summary>
        Public Property IsDropTarget() As Boolean
            Get
                Return _isDropTarget
            End Get
            Set(value As Boolean)
                SetProperty(_isDropTarget, value)
            End Set
        End Property

        ''' <summary>
        ''' Raises property change for counts after item list changes.
        ''' </summary>
        Public Sub RefreshCounts()
            ' The three computed properties have no setters, so they are re-announced here after
            ' items are added, removed or replaced.
            OnPropertyChanged(NameOf(ItemCount))
            OnPropertyChanged(NameOf(TotalStoryPoints))
            OnPropertyChanged(NameOf(IsOverWipLimit))
        End Sub

    End Class

End Namespace
