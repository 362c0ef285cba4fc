Imports Phantom_Planner.Models
Imports Phantom_Planner.Services
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace Services
    ''' <summary>
    ''' Stateless mappers; planner Guids are kept on the results so later imports can be matched
    ''' against earlier ones.
    ''' </summary>
    Public Class ImportService : Implements IImportService

        ''' <summary>
        ''' Load a .phantom file and return the Phantom Project.
        ''' </summary>
        Public Function LoadPhantomFile(filePath As String) As Phantom_Planner.Models.Project Implements IImportService.LoadPhantomFile
            Dim fileService As New Phantom_Planner.Services.FileService()
            Return fileService.LoadFromFile(filePath)
        End Function

        ''' <summary>
        ''' Map Phantom TaskItems to Backlog Items for sprint planning.
        ''' 
        ''' The import assigns an EpicId to each BacklogItem so that
        ''' the original phase structure from Phantom Planner is preserved.
        ''' Each phase gets a corresponding Epic (see MapPhasesToEpics),
        ''' and every task within that phase references the Epic.
        ''' 
        ''' Tasks without a phase assignment (e.g. orphan tasks) are placed
        ''' without an EpicId — they live at the project level in the backlog.
        ''' </summary>
        Public Function MapTasksToBacklogItems(tasks As IEnumerable(Of TaskItem),
                                               phases As IEnumerable(Of Phase)) As List(Of BacklogItem) Implements IImportService.MapTasksToBacklogItems
            Dim result As New List(Of BacklogItem)()

            ' Build a lookup: PhaseId -> EpicId for quick reference.
            ' Epics derived from phases keep the Phase Ids
            ' (mapped 1:1 in MapPhasesToEpics).
            Dim phaseToEpicMap As New Dictionary(Of Guid, Guid)()
            ' Identity map; a repeated phase Id just overwrites with the same value instead of
            ' throwing.
            For Each phase In phases
                ' Phase.Id is the same Guid that becomes Epic.Id
                phaseToEpicMap(phase.Id) = phase.Id
            Next

            For Each task In tasks
                ' StoryPoints stay Nothing, so imported items are left out of burndown totals
                ' until estimated. SortOrder follows input order: 0, 1, 2 and so on.
                Dim backlogItem As New BacklogItem() With {
                    .Title = task.Title,
                    .Description = If(task.Description, String.Empty),
                    .ItemType = BacklogItemType.UserStory,
                    .Status = MapTaskStatus(task.Status),
                    .Priority = task.Priority,
                    .StoryPoints = Nothing,
                    .CreatedDate = task.CreatedDate,
                    .DueDate = task.DueDate,
                    .EstimatedHours = task.EstimatedHours,
                    .ActualHours = task.ActualHours,
                    .CompletedDate = task.CompletedDate,
                    .SourcePhantomTaskId = task.Id,
                    .SortOrder = result.Count
                }

                ' Preserve tags
                If task.Tags IsNot Nothing Then
                    ' A copy, so editing the backlog item's tags leaves the source task's list
                    ' alone.
                    backlogItem.Tags = New List(Of String)(task.Tags)
                End If

                ' Preserve subtasks (copied into a new collection in the backlog item)
                If task.SubTasks IsNot Nothing Then
                    ' Only Id, Title, IsCompleted and SortOrder are carried over; the subtask Ids
                    ' stay the same as in the source.
                    backlogItem.SubTasks = New Collections.ObjectModel.ObservableCollection(Of Phantom_Planner.Models.SubTask)(
                        task.SubTasks.Select(Function(s) New Phantom_Planner.Models.SubTask() With {
                            .Id = s.Id,
                            .Title = s.Title,
                            .IsCompleted = s.IsCompleted,
                            .SortOrder = s.SortOrder
                        }))
                End If

                ' Assign the EpicId from the task's phase so the import
                ' preserves Phantom phase groupings as Sprint Epics.
                If task.PhaseId <> Guid.Empty AndAlso phaseToEpicMap.ContainsKey(task.PhaseId) Then
                    backlogItem.EpicId = phaseToEpicMap(task.PhaseId)
                End If

                ' Track timing dates
                If task.StartDate.HasValue Then backlogItem.StartedDate = task.StartDate

                result.Add(backlogItem)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Map Phantom Team Members to Sprint Team Members.
        ''' </summary>
        Public Function MapPeopleToTeamMembers(people As IEnumerable(Of Phantom_Planner.Models.Person)) As List(Of TeamMember) Implements IImportService.MapPeopleToTeamMembers
            Dim members As New List(Of TeamMember)()

            For Each person In people
                ' Role is always Developer; the planner's free-text role survives only as a note,
                ' for example "Imported role: QA". Capacity starts at 0.
                Dim member As New TeamMember() With {
                    .FirstName = person.FirstName,
                    .LastName = person.LastName,
                    .Email = If(person.Email, String.Empty),
                    .AvatarPath = If(person.AvatarPath, String.Empty),
                    .IsActive = person.IsActive,
                    .Role = TeamRole.Developer,
                    .DefaultCapacityHours = 0,
                    .Notes = If(Not String.IsNullOrEmpty(person.Role), $"Imported role: {person.Role}", String.Empty),
                    .SourcePhantomPersonId = person.Id
                }

                ' Preserve tags
                If person.Tags IsNot Nothing Then
                    member.Tags = New List(Of String)(person.Tags)
                End If

                members.Add(member)
            Next

            Return members
        End Function

        ''' <summary>
        ''' Map Phantom Phases to Sprint Epics.
        ''' 
        ''' Each Phantom Phase becomes an Epic so that the import preserves
        ''' the original project structure. The Epic keeps the same Id as
        ''' the Phase so that tasks can be re-linked after import:
        '''   Phase.Id  =  Epic.Id  (same Guid)
        '''   Task.PhaseId  =  BacklogItem.EpicId  (same Guid)
        ''' </summary>
        Public Function MapPhasesToEpics(phases As IEnumerable(Of Phase)) As List(Of Epic) Implements IImportService.MapPhasesToEpics
            Dim epics As New List(Of Epic)()

            For Each phase In phases
                ' Epic.Id equals Phase.Id, so mapping the same phases twice produces epics with
                ' identical Ids. All epics start as Proposed.
                Dim epic As New Epic() With {
                    .Id = phase.Id,
                    .Name = phase.Name,
                    .Status = EpicStatus.Proposed,
                    .Color = If(phase.Color, "#CBA6F7"),
                    .StartDate = phase.StartDate,
                    .TargetDate = phase.EndDate
                }
                epics.Add(epic)
            Next

            Return epics
        End Function

        ''' <summary>
        ''' Detect duplicate items by comparing SourcePhantomTaskId.
        ''' </summary>
        Public Function DetectDuplicateItems(sourceIds As IEnumerable(Of Guid),
                                             existingItems As IEnumerable(Of BacklogItem)) As List(Of Guid) Implements IImportService.DetectDuplicateItems
            ' Items without a source Id can never match.
            Dim existingSourceIds = existingItems _
                .Where(Function(b) b.SourcePhantomTaskId.HasValue) _
                .Select(Function(b) b.SourcePhantomTaskId.Value) _
                .ToHashSet()

            ' Result keeps the order of sourceIds, and an Id repeated in the input appears
            ' repeatedly in the result.
            Return sourceIds.Where(Function(sid) existingSourceIds.Contains(sid)).ToList()
        End Function

        ''' <summary>
        ''' Detect duplicate team members by comparing SourcePhantomPersonId.
        ''' </summary>
        Public Function DetectDuplicateMembers(sourceIds As IEnumerable(Of Guid),
                                               existingMembers As IEnumerable(Of TeamMember)) As List(Of Guid) Implements IImportService.DetectDuplicateMembers
            Dim existingSourceIds = existingMembers _
                .Where(Function(m) m.SourcePhantomPersonId.HasValue) _
                .Select(Function(m) m.SourcePhantomPersonId.Value) _
                .ToHashSet()

            Return sourceIds.Where(Function(sid) existingSourceIds.Contains(sid)).ToList()
        End Function

        ''' <summary>
        ''' Map a Phantom Planner TaskStatus to a Sprint SprintItemStatus.
        ''' </summary>
        Private Function MapTaskStatus(phantomStatus As Phantom_Planner.Models.Enums.TaskStatus) As SprintItemStatus
            ' NotStarted and any value not listed both map to Backlog.
            Select Case phantomStatus
                Case Phantom_Planner.Models.Enums.TaskStatus.NotStarted
                    Return SprintItemStatus.Backlog
                Case Phantom_Planner.Models.Enums.TaskStatus.ToDo
                    Return SprintItemStatus.ToDo
                Case Phantom_Planner.Models.Enums.TaskStatus.InProgress
                    Return SprintItemStatus.InProgress
                Case Phantom_Planner.Models.Enums.TaskStatus.InReview
                    Return SprintItemStatus.InReview
                Case Phantom_Planner.Models.Enums.TaskStatus.Done
                    Return SprintItemStatus.Done
                Case Phantom_Planner.Models.Enums.TaskStatus.Blocked
                    Return SprintItemStatus.Blocked
                Case Else
                    Return SprintItemStatus.Backlog
            End Select
        End Function

    End Class
End Namespace
