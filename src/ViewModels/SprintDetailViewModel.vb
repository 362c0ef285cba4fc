' Edits a sprint through copies of its fields: the constructor snapshots the Sprint, property
' setters change only those copies and raise change notifications, and ApplyToSprint validates the
' copies and writes them back. Point totals and completion percentage are recomputed on every read
' from the project's backlog items whose SprintId matches the sprint's Id. Changing a date also
' raises a notification for DaysRemaining so bound views refresh it.
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums

Namespace ViewModels
    ''' <summary>
    ''' Detail ViewModel for the sprint detail editing form.
    ''' Wraps the shared Sprint model and exposes editable properties.
    ''' </summary>
    Public Class SprintDetailViewModel
        Inherits ViewModelBase

        Private ReadOnly _sprint As Sprint
        ''' <summary>
        ''' May be Nothing, in which case both point totals report 0.
        ''' </summary>
        Private ReadOnly _project As SprintProject

        ''' <summary>
        ''' Pending edits live here. The wrapped Sprint is not touched until ApplyToSprint copies
        ''' them back.
        ''' </summary>
        Private _name As String
        Private _goal As String
        Private _sprintNumber As Integer
        Private _startDate As Date
        Private _endDate As Date
        Private _status As SprintStatus
        Private _plannedCapacity As Double

        Public Sub New(sprint As Sprint, project As SprintProject)
            _sprint = sprint
            _project = project

            ' A null Name or Goal becomes an empty string, so bindings and the later
            ' IsNullOrWhiteSpace check always work on a real string.
            _name = If(sprint.Name Is Nothing, String.Empty, sprint.Name)
            _goal = If(sprint.Goal Is Nothing, String.Empty, sprint.Goal)
            _sprintNumber = sprint.SprintNumber
            _startDate = sprint.StartDate
            _endDate = sprint.EndDate
            _status = sprint.Status
            _plannedCapacity = sprint.PlannedCapacity
        End Sub

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                SetProperty(_name, value, NameOf(Name))
            End Set
        End Property

        Public Property Goal As String
            Get
                Return _goal
            End Get
            Set(value As String)
                SetProperty(_goal, value, NameOf(Goal))
            End Set
        End Property

        Public ReadOnly Property SprintNumber As Integer
            Get
                Return _sprintNumber
            End Get
        End Property

        Public Property StartDate As Date
            Get
                Return _startDate
            End Get
            Set(value As Date)
                If SetProperty(_startDate, value, NameOf(StartDate)) Then
                    OnPropertyChanged(NameOf(DaysRemaining))
                End If
            End Set
        End Property

        Public Property EndDate As Date
            Get
                Return _endDate
            End Get
            Set(value As Date)
                ' DaysRemaining is derived from the end date, so it is re-announced only when
                ' SetProperty reports that the value actually changed.
                If SetProperty(_endDate, value, NameOf(EndDate)) Then
                    OnPropertyChanged(NameOf(DaysRemaining))
                End If
            End Set
        End Property

        Public Property Status As SprintStatus
            Get
                Return _status
            End Get
            Set(value As SprintStatus)
                SetProperty(_status, value, NameOf(Status))
            End Set
        End Property

        Public Property PlannedCapacity As Double
            Get
                Return _plannedCapacity
            End Get
            Set(value As Double)
                SetProperty(_plannedCapacity, value, NameOf(PlannedCapacity))
            End Set
        End Property

        Public ReadOnly Property CommittedPoints As Integer
            Get
                If _project Is Nothing Then Return 0
                ' Items without an estimate are excluded rather than counted as zero. For example,
                ' assigned items with 3 points, 5 points and no estimate give 8.
                Return _project.Backlog _
                    .Where(Function(b) b.SprintId.HasValue AndAlso
                                       b.SprintId.Value = _sprint.Id AndAlso
                                       b.StoryPoints.HasValue) _
                    .Sum(Function(b) b.StoryPoints.GetValueOrDefault())
            End Get
        End Property

        Public ReadOnly Property CompletedPoints As Integer
            Get
                If _project Is Nothing Then Return 0
                ' Uses the same filter as CommittedPoints plus the Done status, so it sums a
                ' subset of the committed items.
                Return _project.Backlog _
                    .Where(Function(b) b.SprintId.HasValue AndAlso
                                       b.SprintId.Value = _sprint.Id AndAlso
                                       b.Status = SprintItemStatus.Done AndAlso
                                       b.StoryPoints.HasValue) _
                    .Sum(Function(b) b.StoryPoints.GetValueOrDefault())
            End Get
        End Property

        Public ReadOnly Property DaysRemaining As Integer
            Get
                ' Past end dates clamp to 0. An end date three days ahead gives 3. A time-of-day
                ' part makes TotalDays fractional, and CInt rounds it half to even.
                If _endDate < Date.Today Then Return 0
                Return CInt((_endDate - Date.Today).TotalDays)
            End Get
        End Property

        Public ReadOnly Property CompletionPercentage As Double
            Get
                Dim committed = CommittedPoints
                ' Guards against dividing by zero when nothing is estimated. For example, 8 done
                ' of 20 committed gives 40.0.
                If committed = 0 Then Return 0.0
                Return CDbl(CompletedPoints) / committed * 100.0
            End Get
        End Property

        ''' <summary>
        ''' Validates and writes back edited values to the underlying Sprint object.
        ''' Throws ArgumentException if validation fails.
        ''' </summary>
        Public Sub ApplyToSprint()
            ' Every check runs before any assignment, so a thrown ArgumentException leaves the
            ' Sprint unchanged. An empty goal and equal start and end dates are accepted.
            If String.IsNullOrWhiteSpace(_name) Then
                Throw New ArgumentException("Sprint name is required.")
            End If

            If _endDate < _startDate Then
                Throw New ArgumentException("End date must be on or after start date.")
            End If

            If _plannedCapacity < 0 Then
                Throw New ArgumentException("Capacity cannot be negative.")
            End If

            _sprint.Name = _name
            _sprint.Goal = _goal
            _sprint.StartDate = _startDate
            _sprint.EndDate = _endDate
            _sprint.PlannedCapacity = _plannedCapacity
        End Sub
    End Class
End Namespace
