' Drives a four-step wizard that reads a Phantom Planner project file and copies its phases,
' tasks, people and tags into the sprint project held by the injected project service. Setting
' PhantomFilePath, directly or through Browse, loads the file into _phantomProject and fills the
' step 1 counts. That loaded project then gates NextCommand on step 1 and ImportCommand on step 4.
' Moving from step 3 to step 4 runs PrepareImportPreview, which compares the file's ids against
' the current project to build warnings and a summary. ExecuteImport repeats the duplicate checks,
' adds new objects in a fixed order, links assignees, marks the project dirty and clears
' WasCancelled, so the import runs at most once per instance.
Imports System.Collections.ObjectModel
Imports System.Text
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Planner.Models
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Services
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels

    ''' <summary>
    ''' ViewModel for the Import from Phantom Planner dialog (4-step wizard).
    ''' Step 1: Pick .phantom file, show count preview. 
    ''' Step 2: Select what to import. 
    ''' Step 3: Field mapping preview.
    ''' Step 4: Conflict detection and import summary.
    ''' </summary>
    Public Class PhantomImportViewModel
        Inherits ViewModelBase

#Region "Fields"

        ''' <summary>
        ''' Supplies CurrentProject, IsProjectLoaded and MarkDirty; every collection the import
        ''' writes to is reached through it.
        ''' </summary>
        Private ReadOnly _projectService As ISprintProjectService
        ''' <summary>
        ''' Created by the constructor rather than passed in; it loads the file, detects duplicates
        ''' and performs the task, person and phase mappings.
        ''' </summary>
        Private ReadOnly _importService As ImportService
        ''' <summary>
        ''' Set only by LoadPreview; Nothing means no readable file is loaded, which disables Next
        ''' on step 1 and the import command.
        ''' </summary>
        Private _phantomProject As Project
        ''' <summary>
        ''' Starts True and turns False only as the last step of a completed ExecuteImport, which
        ''' also reads it to refuse a second run.
        ''' </summary>
        Private _wasCancelled As Boolean = True

#End Region

#Region "Step Navigation"

        ''' <summary>
        ''' Runs from 1 to 4; GoNext and GoBack clamp it to that range, and CanGoNext, BackCommand
        ''' and ImportCommand read the field directly.
        ''' </summary>
        Private _currentStep As Integer = 1
        Public Property CurrentStep As Integer
            Get
                Return _currentStep
            End Get
            Set(value As Integer)
                SetProperty(_currentStep, value)
            End Set
        End Property

#End Region

#Region "Step 1 Properties"

        Private _phantomFilePath As String = String.Empty
        ''' <summary>Path to the .phantom file to import.</summary>
        Public Property PhantomFilePath As String
            Get
                Return _phantomFilePath
            End Get
            Set(value As String)
                ' The file is reread only when SetProperty reports a change, so assigning the same
                ' path again does not reload it.
                If SetProperty(_phantomFilePath, value) Then
                    LoadPreview()
                End If
            End Set
        End Property

        Private _phantomProjectName As String = String.Empty
        ''' <summary>Name of the loaded Phantom Planner project.</summary>
        Public Property PhantomProjectName As String
            Get
                Return _phantomProjectName
            End Get
            Set(value As String)
                SetProperty(_phantomProjectName, value)
            End Set
        End Property

        Private _taskCount As Integer
        ''' <summary>Total tasks in the Phantom Planner file.</summary>
        Public Property TaskCount As Integer
            Get
                Return _taskCount
            End Get
            Set(value As Integer)
                SetProperty(_taskCount, value)
            End Set
        End Property

        Private _peopleCount As Integer
        ''' <summary>Total people in the Phantom Planner file.</summary>
        Public Property PeopleCount As Integer
            Get
                Return _peopleCount
            End Get
            Set(value As Integer)
                SetProperty(_peopleCount, value)
            End Set
        End Property

        Private _phaseCount As Integer
        ''' <summary>Total phases in the Phantom Planner file.</summary>
        Public Property PhaseCount As Integer
            Get
                Return _phaseCount
            End Get
            Set(value As Integer)
                SetProperty(_phaseCount, value)
            End Set
        End Property

#End Region

#Region "Step 2 Properties"

        ''' <summary>
        ''' The four import flags default to True, so every category is selected when the wizard
        ''' opens.
        ''' </summary>
        Private _importTasks As Boolean = True
        ''' <summary>Whether to import tasks as backlog items.</summary>
        Public Property ImportTasks As Boolean
            Get
                Return _importTasks
            End Get
            Set(value As Boolean)
                SetProperty(_importTasks, value)
            End Set
        End Property

        Private _importPeople As Boolean = True
        ''' <summary>Whether to import people as team members.</summary>
        Public Property ImportPeople As Boolean
            Get
                Return _importPeople
            End Get
            Set(value As Boolean)
                SetProperty(_importPeople, value)
            End Set
        End Property

        Private _importPhases As Boolean = True
        ''' <summary>Whether to import phases as epics.</summary>
        Public Property ImportPhases As Boolean
            Get
                Return _importPhases
            End Get
            Set(value As Boolean)
                SetProperty(_importPhases, value)
            End Set
        End Property

        Private _importTags As Boolean = True
        ''' <summary>Whether to import tags.</summary>
        Public Property ImportTags As Boolean
            Get
                Return _importTags
            End Get
            Set(value As Boolean)
                SetProperty(_importTags, value)
            End Set
        End Property

#End Region

#Region "Step 3 Properties"

        ''' <summary>
        ''' Filled once in the constructor; nothing in this class reads the entries back, so they
        ''' describe the mapping for display and do not drive it.
        ''' </summary>
        Private _fieldMappingPreview As ObservableCollection(Of FieldMappingEntry)
        ''' <summary>Field mapping preview entries (populated statically).</summary>
        Public Property FieldMappingPreview As ObservableCollection(Of FieldMappingEntry)
            Get
                Return _fieldMappingPreview
            End Get
            Set(value As ObservableCollection(Of FieldMappingEntry))
                SetProperty(_fieldMappingPreview, value)
            End Set
        End Property

        ''' <summary>
        ''' Cleared and refilled on each PrepareImportPreview run, so going back and forward again
        ''' does not stack old warnings.
        ''' </summary>
        Private _duplicateWarnings As ObservableCollection(Of String)
        ''' <summary>Duplicate/conflict warning messages.</summary>
        Public Property DuplicateWarnings As ObservableCollection(Of String)
            Get
                Return _duplicateWarnings
            End Get
            Set(value As ObservableCollection(Of String))
                SetProperty(_duplicateWarnings, value)
            End Set
        End Property

        Private _importSummary As String = String.Empty
        ''' <summary>Summary of what will be imported.</summary>
        Public Property ImportSummary As String
            Get
                Return _importSummary
            End Get
            Set(value As String)
                SetProperty(_importSummary, value)
            End Set
        End Property

#End Region

#Region "Result"

        ''' <summary>
        ''' Indicates whether the wizard was cancelled (False once the import has completed).
        ''' </summary>
        Public ReadOnly Property WasCancelled As Boolean
            Get
                Return _wasCancelled
            End Get
        End Property

#End Region

#Region "Commands"

        Private _browseCommand As RelayCommand
        ''' <summary>Command to open a file picker for .phantom files.</summary>
        Public ReadOnly Property BrowseCommand As RelayCommand
            Get
                ' Each command is created on first access and cached, so the view binds to the
                ' same instance every time.
                If _browseCommand Is Nothing Then
                    _browseCommand = New RelayCommand(AddressOf Browse, Nothing)
                End If
                Return _browseCommand
            End Get
        End Property

        Private _nextCommand As RelayCommand
        ''' <summary>Command to advance to the next step.</summary>
        Public ReadOnly Property NextCommand As RelayCommand
            Get
                If _nextCommand Is Nothing Then
                    _nextCommand = New RelayCommand(AddressOf GoNext, AddressOf CanGoNext)
                End If
                Return _nextCommand
            End Get
        End Property

        Private _backCommand As RelayCommand
        ''' <summary>Command to go back to the previous step.</summary>
        Public ReadOnly Property BackCommand As RelayCommand
            Get
                If _backCommand Is Nothing Then
                    ' Back is enabled on every step after the first.
                    _backCommand = New RelayCommand(AddressOf GoBack, Function() _currentStep > 1)
                End If
                Return _backCommand
            End Get
        End Property

        Private _importCommand As RelayCommand
        ''' <summary>Command to execute the import.</summary>
        Public ReadOnly Property ImportCommand As RelayCommand
            Get
                If _importCommand Is Nothing Then
                    ' Enabled only on step 4 with a file loaded; ExecuteImport checks these
                    ' conditions again, plus an open target project and the one-run rule.
                    _importCommand = New RelayCommand(AddressOf ExecuteImport, Function() _currentStep = 4 AndAlso _phantomProject IsNot Nothing)
                End If
                Return _importCommand
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Creates a new PhantomImportViewModel.
        ''' </summary>
        ''' <param name="projectService">Sprint project service for accessing current project.</param>
        Public Sub New(projectService As ISprintProjectService)
            _projectService = projectService
            _importService = New ImportService()
            _fieldMappingPreview = New ObservableCollection(Of FieldMappingEntry)()
            _duplicateWarnings = New ObservableCollection(Of String)()
            ' The mapping table does not depend on the file, so it is built once here rather than
            ' on each load.
            PopulateFieldMappings()
        End Sub

#End Region

#Region "Methods — Step 1"

        ''' <summary>
        ''' Opens a file picker for .phantom files.
        ''' </summary>
        Private Sub Browse()
            Dim dialog = New Microsoft.Win32.OpenFileDialog() With {
                .Filter = "Phantom Planner Files (*.phantom)|*.phantom|All Files (*.*)|*.*",
                .Title = "Select Phantom Planner Project"
            }
            If dialog.ShowDialog() = True Then
                ' Assigning through the property rather than the field is what triggers
                ' LoadPreview; a cancelled dialog leaves the current path and preview untouched.
                PhantomFilePath = dialog.FileName
            End If
        End Sub

        ''' <summary>
        ''' Loads the preview data for the selected file.
        ''' </summary>
        Private Sub LoadPreview()
            ' Clearing everything first means an empty path, a missing file or a failed load
            ' leaves no stale project or counts from an earlier file.
            _phantomProject = Nothing
            PhantomProjectName = String.Empty
            TaskCount = 0
            PeopleCount = 0
            PhaseCount = 0

            ' A path that does not exist is not treated as an error: the preview stays empty and
            ' Next remains disabled.
            If Not String.IsNullOrEmpty(_phantomFilePath) AndAlso IO.File.Exists(_phantomFilePath) Then
                Try
                    _phantomProject = _importService.LoadPhantomFile(_phantomFilePath)
                    If _phantomProject IsNot Nothing Then
                        PhantomProjectName = _phantomProject.Name
                        ' A null collection counts as zero, so the preview still shows when the
                        ' file lacks that section.
                        TaskCount = If(_phantomProject.Tasks IsNot Nothing, _phantomProject.Tasks.Count, 0)
                        PeopleCount = If(_phantomProject.People IsNot Nothing, _phantomProject.People.Count, 0)
                        PhaseCount = If(_phantomProject.Phases IsNot Nothing, _phantomProject.Phases.Count, 0)
                    End If
                Catch
                    ' When LoadPhantomFile throws, _phantomProject stays at the Nothing set above,
                    ' so this text appears as the project name while Next stays disabled.
                    PhantomProjectName = "Error loading file"
                    TaskCount = 0
                    PeopleCount = 0
                    PhaseCount = 0
                End Try
            End If
        End Sub

#End Region

#Region "Methods — Navigation"

        ''' <summary>
        ''' Decides whether Next is enabled for the current step; step 4 returns False because it is
        ''' the last.
        ''' </summary>
        Private Function CanGoNext() As Boolean
            Select Case _currentStep
                Case 1
                    Return _phantomProject IsNot Nothing
                Case 2
                    ' Tags are not counted here, so selecting only tags cannot move past step 2.
                    Return _importTasks OrElse _importPeople OrElse _importPhases
                Case 3
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Private Sub GoNext()
            ' The preview is built on the step 3 to step 4 transition, so it reflects the step 2
            ' choices at that moment; going back, changing flags and returning rebuilds it.
            If _currentStep = 3 Then
                PrepareImportPreview()
            End If
            ' Math.Min holds the step at 4: from step 3 it becomes 4, and a call on step 4
            ' computes Min(5, 4) and stays at 4.
            CurrentStep = Math.Min(_currentStep + 1, 4)
        End Sub

        Private Sub GoBack()
            ' Clamped the same way, so a call on step 1 leaves it at 1.
            CurrentStep = Math.Max(_currentStep - 1, 1)
        End Sub

#End Region

#Region "Methods — Step 4 Preview"

        ''' <summary>
        ''' Prepares the import preview: detects duplicates and builds summary.
        ''' </summary>
        Private Sub PrepareImportPreview()
            _duplicateWarnings.Clear()
            Dim summaryLines As New StringBuilder()

            ' Each section runs only when its flag is set and the file has that collection, so
            ' unchecked or absent sections add no summary line.
            If _importTasks AndAlso _phantomProject.Tasks IsNot Nothing Then
                Dim dupeTaskIds = _importService.DetectDuplicateItems(
                    _phantomProject.Tasks.Select(Function(t) t.Id),
                    _projectService.CurrentProject.Backlog)
                ' New items are the file's total minus those already present: 10 tasks with 3 ids
                ' already in the backlog gives "Tasks: 7 new, 3 duplicates" and a warning that 3
                ' tasks will be skipped.
                Dim newTaskCount = _phantomProject.Tasks.Count - dupeTaskIds.Count
                summaryLines.AppendLine($"Tasks: {newTaskCount} new, {dupeTaskIds.Count} duplicates")
                If dupeTaskIds.Count > 0 Then
                    _duplicateWarnings.Add($"{dupeTaskIds.Count} task(s) already imported — will be skipped")
                End If
            End If

            If _importPeople AndAlso _phantomProject.People IsNot Nothing Then
                Dim dupeMemberIds = _importService.DetectDuplicateMembers(
                    _phantomProject.People.Select(Function(p) p.Id),
                    _projectService.CurrentProject.TeamMembers)
                Dim newMemberCount = _phantomProject.People.Count - dupeMemberIds.Count
                summaryLines.AppendLine($"People: {newMemberCount} new, {dupeMemberIds.Count} duplicates")
                If dupeMemberIds.Count > 0 Then
                    _duplicateWarnings.Add($"{dupeMemberIds.Count} team member(s) already imported — will be skipped")
                End If
            End If

            If _importPhases AndAlso _phantomProject.Phases IsNot Nothing Then
                ' Phases are counted here without a duplicate check; ExecuteImport later skips any
                ' epic whose Id already exists.
                summaryLines.AppendLine($"Phases → Epics: {_phantomProject.Phases.Count}")
            End If

            ' The summary is an empty string when no selected section has data.
            ImportSummary = summaryLines.ToString()
        End Sub

#End Region

#Region "Methods — Import Execution"

        ''' <summary>
        ''' Executes the import: maps Phantom tasks to backlog items,
        ''' phases to epics, and people to team members.
        ''' </summary>
        Private Sub ExecuteImport()
            ' Returns without touching the project after a completed import, before step 4, with
            ' no file loaded, or when no sprint project is open.
            If Not _wasCancelled OrElse _currentStep <> 4 OrElse _phantomProject Is Nothing OrElse Not _projectService.IsProjectLoaded Then Return

            ' Holds only items added in this run, so the assignee pass below leaves backlog items
            ' that already existed alone.
            Dim createdBacklogItems As New List(Of BacklogItem)

            ' Import Phases as Epics (must happen BEFORE tasks so epic-backlog link works)
            If _importPhases AndAlso _phantomProject.Phases IsNot Nothing Then
                Dim epics = _importService.MapPhasesToEpics(_phantomProject.Phases)
                For Each epic In epics
                    ' Epics are matched by Id, so importing the same file twice does not add a
                    ' second epic with that Id.
                    If _projectService.CurrentProject.Epics.FirstOrDefault(Function(e) e.Id = epic.Id) Is Nothing Then
                        _projectService.CurrentProject.Epics.Add(epic)
                    End If
                Next
            End If

            ' Import Tasks as Backlog Items
            If _importTasks AndAlso _phantomProject.Tasks IsNot Nothing Then
                ' Duplicates are detected again against the live backlog rather than reusing the
                ' preview counts, so the import reflects the project as it is now.
                Dim existingTaskIds = _importService.DetectDuplicateItems(
                    _phantomProject.Tasks.Select(Function(t) t.Id),
                    _projectService.CurrentProject.Backlog)
                ' Deferred query, evaluated when the mapper enumerates it, against the id set
                ' computed above before any item is added.
                Dim newTasks = _phantomProject.Tasks.Where(Function(t) Not existingTaskIds.Contains(t.Id))
                ' Only phases whose Id matches an epic now in the project are passed on, so tasks
                ' link only to epics that exist. Epics from earlier imports also match when phases
                ' are unchecked this time. A file without phases gives none. The query is deferred
                ' and reads Epics only when mapping enumerates it.
                Dim phases = If(_phantomProject.Phases, New List(Of Phase)()).Where(Function(p) _projectService.CurrentProject.Epics.Any(Function(e) e.Id = p.Id))
                Dim backlogItems = _importService.MapTasksToBacklogItems(newTasks, phases)
                For Each bi In backlogItems
                    ' Each mapped item goes into the project backlog and into the local list used
                    ' for assignee linking.
                    _projectService.CurrentProject.Backlog.Add(bi)
                    createdBacklogItems.Add(bi)
                Next
            End If

            ' Import People as Team Members
            If _importPeople AndAlso _phantomProject.People IsNot Nothing Then
                ' Same pattern as tasks: person ids already present among team members are left
                ' out before mapping.
                Dim existingPersonIds = _importService.DetectDuplicateMembers(
                    _phantomProject.People.Select(Function(p) p.Id),
                    _projectService.CurrentProject.TeamMembers)
                Dim newPeople = _phantomProject.People.Where(Function(p) Not existingPersonIds.Contains(p.Id))
                Dim members = _importService.MapPeopleToTeamMembers(newPeople)
                For Each member In members
                    _projectService.CurrentProject.TeamMembers.Add(member)
                Next
            End If

            ' Import Tags
            If _importTags AndAlso _phantomProject.Tags IsNot Nothing Then
                For Each tag In _phantomProject.Tags
                    ' Contains is checked before each Add, so tags already in the project, and
                    ' repeats within the file, end up added once.
                    If Not _projectService.CurrentProject.Tags.Contains(tag) Then
                        _projectService.CurrentProject.Tags.Add(tag)
                    End If
                Next
            End If

            ' Assign team members to backlog items based on phantom task assignees
            For Each bi In createdBacklogItems
                ' Runs after people are added so newly created members can match; each created
                ' item finds its source task through SourcePhantomTaskId.
                Dim phantomTask = _phantomProject.Tasks.First(Function(t) t.Id = bi.SourcePhantomTaskId)
                ' The first team member whose SourcePhantomPersonId is among the task's
                ' AssigneeIds is chosen, so a task with several assignees links to one; with
                ' people unchecked, members from an earlier import can still match.
                Dim assignee = _projectService.CurrentProject.TeamMembers.FirstOrDefault(Function(m) m.SourcePhantomPersonId.HasValue AndAlso phantomTask.AssigneeIds.Contains(m.SourcePhantomPersonId.Value))
                ' Without a match the item keeps whatever AssigneeId the mapper gave it.
                If assignee IsNot Nothing Then
                    bi.AssigneeId = assignee.Id
                End If
            Next

            ' Reports the changes through MarkDirty, then clears _wasCancelled so WasCancelled
            ' reads False and the guard at the top refuses a rerun.
            _projectService.MarkDirty()
            _wasCancelled = False
        End Sub

#End Region

#Region "Methods — Field Mapping"

        ''' <summary>
        ''' Populates the static field mapping preview entries.
        ''' </summary>
        Private Sub PopulateFieldMappings()
            ' Fixed text triples of source field, target field and note; the list is the same for
            ' every file and is not read by the import.
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "TaskItem.Title", .TargetField = "BacklogItem.Title", .Notes = "Direct"})
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "TaskItem.Description", .TargetField = "BacklogItem.Description", .Notes = "Direct"})
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "TaskItem.Status", .TargetField = "BacklogItem.Status", .Notes = "Mapped (Review→InReview)"})
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "TaskItem.Priority", .TargetField = "BacklogItem.Priority", .Notes = "Direct (same enum)"})
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "TaskItem.SubTasks", .TargetField = "BacklogItem.SubTasks", .Notes = "Direct (same model)"})
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "TaskItem.Tags", .TargetField = "BacklogItem.Tags", .Notes = "Direct"})
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "TaskItem.PhaseId", .TargetField = "BacklogItem.EpicId", .Notes = "Phase→Epic mapping"})
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "(none)", .TargetField = "BacklogItem.ItemType", .Notes = "Defaults to UserStory"})
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "(none)", .TargetField = "BacklogItem.StoryPoints", .Notes = "Not set — requires estimation"})
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "Person.FirstName/LastName", .TargetField = "TeamMember.FirstName/LastName", .Notes = "Direct"})
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "Person.Role (string)", .TargetField = "TeamMember.Notes", .Notes = "Stored in Notes; Role defaults to Developer"})
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "Phase.Name", .TargetField = "Epic.Name", .Notes = "Direct"})
            _fieldMappingPreview.Add(New FieldMappingEntry With {.SourceField = "Phase.EndDate", .TargetField = "Epic.TargetDate", .Notes = "EndDate→TargetDate"})
        End Sub

#End Region

    End Class

End Namespace
