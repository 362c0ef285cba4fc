Imports Phantom_Planner.Helpers
Imports Phantom_Sprint.Models.Enums

Namespace Models
    ''' <summary>
    ''' Observable team member; FullName is derived from FirstName and LastName and has no backing
    ''' field of its own.
    ''' </summary>
    Public Class TeamMember : Inherits ObservableObject

        Public Sub New()
            ' Every new instance gets a fresh Guid; assigning Id afterwards replaces it.
            _id = Guid.NewGuid()
        End Sub

        ''' <summary>
        ''' Unique identifier for this team member.
        ''' </summary>
        Private _id As Guid
        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set(value As Guid)
                SetProperty(_id, value)
            End Set
        End Property

        ''' <summary>
        ''' First name.
        ''' </summary>
        Private _firstName As String = String.Empty
        Public Property FirstName As String
            Get
                Return _firstName
            End Get
            Set(value As String)
                ' FullName has no setter, so a change to either name part must raise its
                ' notification here, and only when SetProperty reports an actual change.
                If SetProperty(_firstName, value) Then OnPropertyChanged(NameOf(FullName))
            End Set
        End Property

        ''' <summary>
        ''' Last name.
        ''' </summary>
        Private _lastName As String = String.Empty
        Public Property LastName As String
            Get
                Return _lastName
            End Get
            Set(value As String)
                If SetProperty(_lastName, value) Then OnPropertyChanged(NameOf(FullName))
            End Set
        End Property

        ''' <summary>
        ''' This member's sprint team role.
        ''' </summary>
        Private _role As TeamRole = TeamRole.Developer
        Public Property Role As TeamRole
            Get
                Return _role
            End Get
            Set(value As TeamRole)
                SetProperty(_role, value)
            End Set
        End Property

        ''' <summary>
        ''' Email address (optional).
        ''' </summary>
        Private _email As String = String.Empty
        Public Property Email As String
            Get
                Return _email
            End Get
            Set(value As String)
                SetProperty(_email, value)
            End Set
        End Property

        ''' <summary>
        ''' Avatar image path (optional).
        ''' </summary>
        Private _avatarPath As String = String.Empty
        Public Property AvatarPath As String
            Get
                Return _avatarPath
            End Get
            Set(value As String)
                SetProperty(_avatarPath, value)
            End Set
        End Property

        ''' <summary>
        ''' Whether this member is currently active on the team.
        ''' </summary>
        Private _isActive As Boolean = True
        Public Property IsActive As Boolean
            Get
                Return _isActive
            End Get
            Set(value As Boolean)
                SetProperty(_isActive, value)
            End Set
        End Property

        ''' <summary>
        ''' Default hours per sprint this member can commit.
        ''' Used when auto-calculating sprint capacity.
        ''' </summary>
        Private _defaultCapacityHours As Double = 0
        Public Property DefaultCapacityHours As Double
            Get
                Return _defaultCapacityHours
            End Get
            Set(value As Double)
                SetProperty(_defaultCapacityHours, value)
            End Set
        End Property

        ''' <summary>
        ''' Freeform notes.
        ''' </summary>
        Private _notes As String = String.Empty
        Public Property Notes As String
            Get
                Return _notes
            End Get
            Set(value As String)
                SetProperty(_notes, value)
            End Set
        End Property

        ''' <summary>
        ''' Tags for filtering/grouping.
        ''' </summary>
        Private _tags As List(Of String) = New List(Of String)()
        Public Property Tags As List(Of String)
            Get
                Return _tags
            End Get
            Set(value As List(Of String))
                ' Adding to or removing from the list goes through the getter and never reaches
                ' this setter, so only replacing the whole list raises a change.
                SetProperty(_tags, value)
            End Set
        End Property

        ''' <summary>
        ''' If imported from Phantom Planner, the original Person ID
        ''' is stored here — enabling re-sync of name/email changes.
        ''' </summary>
        Private _sourcePhantomPersonId As Guid?
        Public Property SourcePhantomPersonId As Guid?
            Get
                Return _sourcePhantomPersonId
            End Get
            Set(value As Guid?)
                ' Stays Nothing for members created by hand; DetectDuplicateMembers ignores such
                ' members.
                SetProperty(_sourcePhantomPersonId, value)
            End Set
        End Property

        ''' <summary>
        ''' Computed display name: "FirstName LastName".
        ''' Trimmed so it doesn't leave trailing space if one is empty.
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                ' Trim also strips any leading or trailing spaces inside the names. Example: "Ana"
                ' and "" give "Ana", and two empty names give "".
                Return $"{FirstName} {LastName}".Trim()
            End Get
        End Property

    End Class
End Namespace
