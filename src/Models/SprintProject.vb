' Aggregates an entire project into one change-notifying root: metadata and estimation settings
' sit beside ObservableCollections for sprints, backlog, epics, team, impediments, stand-ups,
' retrospectives and tags, plus a nested settings object. Child records point at one another
' through Guid fields such as Sprint.ItemIds and StandUpEntry.SprintId, and this class does not
' check that those ids resolve within its collections. Replacing a whole collection notifies
' through SetProperty. SprintProjectFileWrapper pairs the root with a schema version string for a
' saved file.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Helpers
Imports Phantom_Sprint.Models.Enums

Namespace Models

    ''' <summary>
    ''' Top-level container for a sprint project.
    ''' Holds the project metadata, backlog, sprints, team, impediments, and settings.
    ''' </summary>
    Public Class SprintProject
        Inherits ObservableObject

        ''' <summary>
        ''' A new project gets its own Guid unless Id is reassigned.
        ''' </summary>
        Private _id As Guid = Guid.NewGuid()
        Private _name As String = String.Empty
        ''' <summary>
        ''' New projects default to Scrum, a 14-day sprint length and the Fibonacci point scale.
        ''' </summary>
        Private _methodology As MethodologyTemplate = MethodologyTemplate.Scrum
        Private _description As String = String.Empty
        ''' <summary>
        ''' Left at DateTime.MinValue until set, unlike CreatedDate and ModifiedDate, which take the
        ''' construction date.
        ''' </summary>
        Private _startDate As DateTime
        ''' <summary>
        ''' Nothing means no end date has been set.
        ''' </summary>
        Private _endDate As DateTime?
        Private _createdDate As DateTime = DateTime.Today
        ''' <summary>
        ''' Set to the construction date; no setter in this class updates it when other properties
        ''' change, so callers must refresh it themselves.
        ''' </summary>
        Private _modifiedDate As DateTime = DateTime.Today
        ''' <summary>
        ''' Stored as a count of days with no range check, so zero or negative values are kept as
        ''' given.
        ''' </summary>
        Private _defaultSprintDuration As Integer = 14
        Private _pointScale As PointScale = PointScale.Fibonacci
        ''' <summary>
        ''' Starts empty and is kept whichever PointScale is selected; this class does not clear it
        ''' when the scale changes.
        ''' </summary>
        Private _customPointValues As New List(Of Integer)
        ''' <summary>
        ''' Both checklists start empty and are plain Lists, so editing their entries raises no
        ''' change notification from this class.
        ''' </summary>
        Private _definitionOfDone As New List(Of String)
        Private _definitionOfReady As New List(Of String)
        ''' <summary>
        ''' Starts with no columns; nothing here seeds default columns for the methodology.
        ''' </summary>
        Private _boardColumns As New ObservableCollection(Of BoardColumn)
        ''' <summary>
        ''' Sprint.ItemIds holds ids of backlog items, so the sprints here and the entries in
        ''' Backlog are linked only by those Guid values.
        ''' </summary>
        Private _sprints As New ObservableCollection(Of Sprint)
        Private _backlog As New ObservableCollection(Of BacklogItem)
        Private _epics As New ObservableCollection(Of Epic)
        Private _teamMembers As New ObservableCollection(Of TeamMember)
        ''' <summary>
        ''' Impediments and stand-up entries are stored regardless of the tracking flags in
        ''' Settings; this class never reads those flags.
        ''' </summary>
        Private _impediments As New ObservableCollection(Of Impediment)
        Private _standUpEntries As New ObservableCollection(Of StandUpEntry)
        ''' <summary>
        ''' Each SprintRetrospective names its sprint through SprintId, while Sprint.RetrospectiveId
        ''' points the other way; nothing here keeps the two in agreement.
        ''' </summary>
        Private _retrospectives As New ObservableCollection(Of SprintRetrospective)
        Private _tags As New ObservableCollection(Of String)
        ''' <summary>
        ''' Each new project creates its own settings object with that class's defaults; assigning
        ''' Settings swaps the whole object rather than copying values.
        ''' </summary>
        Private _settings As New SprintProjectSettings()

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

        Public Property Methodology As MethodologyTemplate
            Get
                Return _methodology
            End Get
            Set(value As MethodologyTemplate)
                SetProperty(_methodology, value)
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

        Public Property StartDate As DateTime
            Get
                Return _startDate
            End Get
            Set(value As DateTime)
                SetProperty(_startDate, value)
            End Set
        End Property

        Public Property EndDate As DateTime?
            Get
                Return _endDate
            End Get
            Set(value As DateTime?)
                SetProperty(_endDate, value)
            End Set
        End Property

        Public Property CreatedDate As DateTime
            Get
                Return _createdDate
            End Get
            Set(value As DateTime)
                SetProperty(_createdDate, value)
            End Set
        End Property

        Public Property ModifiedDate As DateTime
            Get
                Return _modifiedDate
            End Get
            Set(value As DateTime)
                SetProperty(_modifiedDate, value)
            End Set
        End Property

        ''' <summary>Default number of days for new sprints.</summary>
        Public Property DefaultSprintDuration As Integer
            Get
                Return _defaultSprintDuration
            End Get
            Set(value As Integer)
                SetProperty(_defaultSprintDuration, value)
            End Set
        End Property

        Public Property PointScale As PointScale
            Get
                Return _pointScale
            End Get
            Set(value As PointScale)
                SetProperty(_pointScale, value)
            End Set
        End Property

        ''' <summary>Custom point values when PointScale = Custom.</summary>
        Public Property CustomPointValues As List(Of Integer)
            Get
                Return _customPointValues
            End Get
            Set(value As List(Of Integer))
                SetProperty(_customPointValues, value)
            End Set
        End Property

        ''' <summary>Checklist items a backlog item must satisfy to be considered "Done".</summary>
        Public Property DefinitionOfDone As List(Of String)
            Get
                Return _definitionOfDone
            End Get
            Set(value As List(Of String))
                SetProperty(_definitionOfDone, value)
            End Set
        End Property

        ''' <summary>Checklist items a backlog item must satisfy to be ready for a sprint.</summary>
        Public Property DefinitionOfReady As List(Of String)
            Get
                Return _definitionOfReady
            End Get
            Set(value As List(Of String))
                SetProperty(_definitionOfReady, value)
            End Set
        End Property

        ''' <summary>Board column definitions — customizable per project.</summary>
        Public Property BoardColumns As ObservableCollection(Of BoardColumn)
            Get
                Return _boardColumns
            End Get
            Set(value As ObservableCollection(Of BoardColumn))
                SetProperty(_boardColumns, value)
            End Set
        End Property

        Public Property Sprints As ObservableCollection(Of Sprint)
            Get
                Return _sprints
            End Get
            Set(value As ObservableCollection(Of Sprint))
                ' Replacing a collection here notifies through SetProperty; Add and Remove on the
                ' existing collection are reported by ObservableCollection itself.
                SetProperty(_sprints, value)
            End Set
        End Property

        Public Property Backlog As ObservableCollection(Of BacklogItem)
            Get
                Return _backlog
            End Get
            Set(value As ObservableCollection(Of BacklogItem))
                SetProperty(_backlog, value)
            End Set
        End Property

        Public Property Epics As ObservableCollection(Of Epic)
            Get
                Return _epics
            End Get
            Set(value As ObservableCollection(Of Epic))
                SetProperty(_epics, value)
            End Set
        End Property

        Public Property TeamMembers As ObservableCollection(Of TeamMember)
            Get
                Return _teamMembers
            End Get
            Set(value As ObservableCollection(Of TeamMember))
                SetProperty(_teamMembers, value)
            End Set
        End Property

        Public Property Impediments As ObservableCollection(Of Impediment)
            Get
                Return _impediments
            End Get
            Set(value As ObservableCollection(Of Impediment))
                SetProperty(_impediments, value)
            End Set
        End Property

        Public Property StandUpEntries As ObservableCollection(Of StandUpEntry)
            Get
                Return _standUpEntries
            End Get
            Set(value As ObservableCollection(Of StandUpEntry))
                SetProperty(_standUpEntries, value)
            End Set
        End Property

        Public Property Retrospectives As ObservableCollection(Of SprintRetrospective)
            Get
                Return _retrospectives
            End Get
            Set(value As ObservableCollection(Of SprintRetrospective))
                SetProperty(_retrospectives, value)
            End Set
        End Property

        Public Property Tags As ObservableCollection(Of String)
            Get
                Return _tags
            End Get
            Set(value As ObservableCollection(Of String))
                SetProperty(_tags, value)
            End Set
        End Property

        Public Property Settings As SprintProjectSettings
            Get
                Return _settings
            End Get
            Set(value As SprintProjectSettings)
                SetProperty(_settings, value)
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Top-level wrapper for a saved sprint project file.
    ''' </summary>
    Public Class SprintProjectFileWrapper
        ''' <summary>
        ''' Defaults to the string "1.0"; this class does not validate it.
        ''' </summary>
        Public Property SchemaVersion As String = "1.0"
        ''' <summary>
        ''' Nothing until a project is assigned.
        ''' </summary>
        Public Property Project As SprintProject
    End Class

End Namespace
