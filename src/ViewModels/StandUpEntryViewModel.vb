' Wraps one stand-up entry and its team member for a single row of a stand-up view. The
' constructor copies the entry's three texts, turning Nothing into an empty string, and its
' absence flag into local fields. Each setter writes the new value straight back onto the same
' entry object, so no separate save step exists here. IsLogged, StatusText and HasBlockers are
' computed from the local fields and re-announced by the setters that affect them.
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums

Namespace ViewModels
    ''' <summary>
    ''' ViewModel for a single stand-up entry
    ''' </summary>
    Public Class StandUpEntryViewModel
        Inherits ViewModelBase

        Private ReadOnly _entry As StandUpEntry
        Private ReadOnly _teamMember As TeamMember
        Private _yesterday As String
        Private _today As String
        Private _blockers As String
        Private _isAbsent As Boolean
        Private _markAbsentCommand As RelayCommand

        Public Sub New(entry As StandUpEntry, teamMember As TeamMember)
            _entry = entry
            _teamMember = teamMember
            ' The entry itself keeps Nothing until a setter writes to it, so its value can differ
            ' from the empty string shown here.
            _yesterday = If(entry.Yesterday, String.Empty)
            _today = If(entry.Today, String.Empty)
            _blockers = If(entry.Blockers, String.Empty)
            _isAbsent = entry.IsAbsent
        End Sub

        Public ReadOnly Property Entry As StandUpEntry
            Get
                Return _entry
            End Get
        End Property

        Public ReadOnly Property TeamMember As TeamMember
            Get
                Return _teamMember
            End Get
        End Property

        ''' <summary>
        ''' Read from the team member on every get; no change notice is raised for it in this class.
        ''' </summary>
        Public ReadOnly Property MemberName As String
            Get
                Return _teamMember.FullName
            End Get
        End Property

        Public ReadOnly Property MemberRole As TeamRole
            Get
                Return _teamMember.Role
            End Get
        End Property

        Public Property Yesterday As String
            Get
                Return _yesterday
            End Get
            Set(value As String)
                ' The entry is written only when the value changes. IsLogged, and StatusText with
                ' it, depend on all four fields, so each setter raises them.
                If SetProperty(_yesterday, value) Then
                    _entry.Yesterday = value
                    OnPropertyChanged(NameOf(IsLogged))
                    OnPropertyChanged(NameOf(StatusText))
                End If
            End Set
        End Property

        Public Property Today As String
            Get
                Return _today
            End Get
            Set(value As String)
                If SetProperty(_today, value) Then
                    _entry.Today = value
                    OnPropertyChanged(NameOf(IsLogged))
                    OnPropertyChanged(NameOf(StatusText))
                End If
            End Set
        End Property

        Public Property Blockers As String
            Get
                Return _blockers
            End Get
            Set(value As String)
                If SetProperty(_blockers, value) Then
                    _entry.Blockers = value
                    OnPropertyChanged(NameOf(IsLogged))
                    OnPropertyChanged(NameOf(StatusText))
                    ' HasBlockers is raised only in this setter, since it reads nothing but the
                    ' blockers text.
                    OnPropertyChanged(NameOf(HasBlockers))
                End If
            End Set
        End Property

        Public Property IsAbsent As Boolean
            Get
                Return _isAbsent
            End Get
            Set(value As Boolean)
                If SetProperty(_isAbsent, value) Then
                    _entry.IsAbsent = value
                    OnPropertyChanged(NameOf(IsLogged))
                    OnPropertyChanged(NameOf(StatusText))
                End If
            End Set
        End Property

        Public ReadOnly Property IsLogged As Boolean
            Get
                ' True when the member is absent or any text has non-whitespace content. For
                ' example, a member who is not absent, with Yesterday holding only spaces and the
                ' other two empty, gives False.
                Return _isAbsent OrElse Not String.IsNullOrWhiteSpace(_yesterday) OrElse
                       Not String.IsNullOrWhiteSpace(_today) OrElse Not String.IsNullOrWhiteSpace(_blockers)
            End Get
        End Property

        Public ReadOnly Property HasBlockers As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(_blockers)
            End Get
        End Property

        Public ReadOnly Property StatusText As String
            Get
                ' Absence is checked first, so a member who is absent and has notes shows Absent,
                ' not Logged. For example, IsAbsent True with Today filled in gives Absent.
                If _isAbsent Then Return "Absent"
                If IsLogged Then Return "Logged"
                Return "Pending"
            End Get
        End Property

        Public ReadOnly Property MarkAbsentCommand As RelayCommand
            Get
                If _markAbsentCommand Is Nothing Then
                    _markAbsentCommand = New RelayCommand(Sub() ToggleAbsent())
                End If
                Return _markAbsentCommand
            End Get
        End Property

        Private Sub ToggleAbsent()
            ' Goes through the IsAbsent property so the entry and the derived notices are updated;
            ' the texts are kept when toggling in either direction.
            IsAbsent = Not _isAbsent
        End Sub

    End Class
End Namespace
