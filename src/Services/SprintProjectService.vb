Imports System.IO
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace Services

    Public Class SprintProjectService
        Implements ISprintProjectService

        ' Auto-save every 5 minutes.
        Private Const AutoSaveIntervalMinutes As Integer = 5

        Private ReadOnly _fileService As ISprintFileService
        Private _currentProject As SprintProject
        Private _currentFilePath As String = String.Empty
        Private _hasUnsavedChanges As Boolean
        Private _changeTracker As Phantom_Planner.Helpers.ProjectChangeTracker

        Public Sub New(fileService As ISprintFileService)
            _fileService = fileService
        End Sub

        ' ── Properties ──────────────────────────────────────────────────────────

        Public ReadOnly Property CurrentProject As SprintProject Implements ISprintProjectService.CurrentProject
            Get
                Return _currentProject
            End Get
        End Property

        Public ReadOnly Property IsProjectLoaded As Boolean Implements ISprintProjectService.IsProjectLoaded
            Get
                Return _currentProject IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property HasUnsavedChanges As Boolean Implements ISprintProjectService.HasUnsavedChanges
            Get
                Return _hasUnsavedChanges
            End Get
        End Property

        Public ReadOnly Property ActiveSprint As Sprint Implements ISprintProjectService.ActiveSprint
            Get
                If _currentProject Is Nothing Then
                    Return Nothing
                End If

                Return _currentProject.Sprints.FirstOrDefault(
                    Function(s) s.Status = SprintStatus.Active)
            End Get
        End Property

        Public ReadOnly Property CurrentFilePath As String Implements ISprintProjectService.CurrentFilePath
            Get
                Return _currentFilePath
            End Get
        End Property

        ' ── Project lifecycle ────────────────────────────────────────────────────

        Public Sub CreateProject(project As SprintProject) Implements ISprintProjectService.CreateProject
            If project Is Nothing Then
                Throw New ArgumentNullException(NameOf(project))
            End If

            SetProject(project)

            ' With an empty path SaveProject returns without writing, so a new project must go
            ' through SaveProjectAs first.
            _currentFilePath = String.Empty
            _hasUnsavedChanges = True

            RaiseEvent ProjectLoaded(Me, EventArgs.Empty)
            RaiseEvent DirtyStateChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub LoadProject(filePath As String) Implements ISprintProjectService.LoadProject
            Dim project = _fileService.LoadFromFile(filePath)

            SetProject(project)

            _currentFilePath = filePath
            _hasUnsavedChanges = False

            _fileService.StartAutoSave(_currentProject, _currentFilePath, AutoSaveIntervalMinutes)

            RaiseEvent ProjectLoaded(Me, EventArgs.Empty)
            RaiseEvent DirtyStateChanged(Me, EventArgs.Empty)

            ' This must run after the project is set, because BurndownService reads the project
            ' through this service.
            Dim snapshotService As New BurndownService(Me)
            snapshotService.AutoSnapshotIfNeeded()
        End Sub

        Public Sub RecoverAutoSave(filePath As String) Implements ISprintProjectService.RecoverAutoSave

            Dim recoveredProject = _fileService.RecoverAutoSave(filePath)

            SetProject(recoveredProject)

            _currentFilePath = filePath
            ' Unlike LoadProject, the recovered project counts as unsaved until it is written to
            ' filePath.
            _hasUnsavedChanges = True

            _fileService.StartAutoSave(_currentProject, _currentFilePath, AutoSaveIntervalMinutes)

            RaiseEvent ProjectLoaded(Me, EventArgs.Empty)
            RaiseEvent DirtyStateChanged(Me, EventArgs.Empty)

            Dim snapshotService As New BurndownService(Me)
            snapshotService.AutoSnapshotIfNeeded()

        End Sub

        Public Sub SaveProject() Implements ISprintProjectService.SaveProject
            ' Without a path this returns silently, so SaveProjectAs is needed.
            If _currentProject Is Nothing OrElse String.IsNullOrEmpty(_currentFilePath) Then
                Return
            End If

            ' On failure the dirty flag and path stay as they were.
            If Not _fileService.SaveToFile(_currentProject, _currentFilePath) Then
                Throw New IOException("The project could not be saved. Check that the folder exists and is writable.")
            End If

            _hasUnsavedChanges = False
            _fileService.StartAutoSave(_currentProject, _currentFilePath, AutoSaveIntervalMinutes)

            RaiseEvent ProjectSaved(Me, EventArgs.Empty)
            RaiseEvent DirtyStateChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub SaveProjectAs(filePath As String) Implements ISprintProjectService.SaveProjectAs
            If _currentProject Is Nothing Then
                Return
            End If

            If Not _fileService.SaveToFile(_currentProject, filePath) Then
                Throw New IOException("The project could not be saved. Check that the folder exists and is writable.")
            End If

            ' The path changes only after a successful write, so a failed Save As keeps the old
            ' path.
            _currentFilePath = filePath
            _hasUnsavedChanges = False
            _fileService.StartAutoSave(_currentProject, _currentFilePath, AutoSaveIntervalMinutes)

            RaiseEvent ProjectSaved(Me, EventArgs.Empty)
            RaiseEvent DirtyStateChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub CloseProject() Implements ISprintProjectService.CloseProject
            ' Auto-save stops first so it never runs against a closed project. After closing,
            ' MarkDirty does nothing because no project is loaded.
            _fileService.StopAutoSave()

            If _changeTracker IsNot Nothing Then
                _changeTracker.Dispose()
                _changeTracker = Nothing
            End If

            _currentProject = Nothing
            _currentFilePath = String.Empty
            _hasUnsavedChanges = False

            RaiseEvent ProjectClosed(Me, EventArgs.Empty)
            RaiseEvent DirtyStateChanged(Me, EventArgs.Empty)
        End Sub

        ' ── Sprint lifecycle ─────────────────────────────────────────────────────

        Public Function CreateSprint(name As String, goal As String, startDate As Date, endDate As Date) As Sprint Implements ISprintProjectService.CreateSprint
            If _currentProject Is Nothing Then
                Return Nothing
            End If

            ' Equal dates are allowed, which makes a one-day sprint.
            If Date.Compare(endDate, startDate) < 0 Then
                Throw New ArgumentException("Sprint end date must be on or after its start date.")
            End If

            ' Sprint numbers stay stable even if sprints are deleted.
            Dim nextNumber As Integer = If(_currentProject.Sprints.Any(),
                                           _currentProject.Sprints.Max(Function(s) s.SprintNumber) + 1,
                                           1)

            ' An empty name falls back to the naming pattern: "Sprint {n}" with next number 4
            ' gives "Sprint 4".
            Dim newSprint = New Sprint() With {
                .Name = If(String.IsNullOrEmpty(name),
                           _currentProject.Settings.SprintNamingPattern.Replace("{n}", nextNumber.ToString()),
                           name),
                .Goal = goal,
                .SprintNumber = nextNumber,
                .StartDate = startDate,
                .EndDate = endDate,
                .Status = SprintStatus.Planning
            }

            ' Sum each active member's default capacity.
            newSprint.PlannedCapacity = _currentProject.TeamMembers _
                .Where(Function(m) m.IsActive) _
                .Sum(Function(m) m.DefaultCapacityHours)

            _currentProject.Sprints.Add(newSprint)
            MarkDirty()

            Return newSprint
        End Function

        Public Sub StartSprint(sprintId As Guid) Implements ISprintProjectService.StartSprint
            If _currentProject Is Nothing Then
                Return
            End If

            ' At most one sprint may be Active. ActiveSprint depends on this because it takes the
            ' first match.
            If ActiveSprint IsNot Nothing Then
                Throw New InvalidOperationException("Cannot start a sprint while another sprint is active.")
            End If

            Dim targetSprint = _currentProject.Sprints.FirstOrDefault(Function(s) s.Id = sprintId)
            If targetSprint Is Nothing Then
                Return
            End If

            If targetSprint.Status <> SprintStatus.Planning Then
                Throw New InvalidOperationException("Only a planned sprint can be started.")
            End If

            ' The CreateSprint date rule is checked again here against the sprint's current dates.
            If targetSprint.EndDate < targetSprint.StartDate Then
                Throw New InvalidOperationException("Sprint dates are invalid.")
            End If

            targetSprint.Status = SprintStatus.Active

            ' Committed total is frozen the instant of activation.
            Dim sprintItems = _currentProject.Backlog _
                .Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = sprintId)

            ' Items without an estimate count as 0, so items of 3, 5 and unestimated commit 8.
            targetSprint.CommittedPoints = sprintItems.Sum(Function(b) If(b.StoryPoints, 0))

            Dim startEntry = New BurndownEntry() With {
                .Date = targetSprint.StartDate,
                .RemainingPoints = targetSprint.CommittedPoints,
                .CompletedPoints = 0,
                .AddedPoints = 0,
                .IdealRemaining = targetSprint.CommittedPoints
            }

            ' Any earlier burndown is dropped. The series restarts with one entry at the start
            ' date whose ideal line equals the committed total.
            targetSprint.DailyBurndown.Clear()
            targetSprint.DailyBurndown.Add(startEntry)

            MarkDirty()
            RaiseEvent SprintStarted(Me, EventArgs.Empty)
        End Sub

        Public Sub CompleteSprint(sprintId As Guid, closureResult As SprintClosureResult) Implements ISprintProjectService.CompleteSprint
            ' A missing or unconfirmed result changes nothing and raises no event.
            If _currentProject Is Nothing OrElse closureResult Is Nothing OrElse Not closureResult.Confirmed Then
                Return
            End If

            Dim closingSprint = _currentProject.Sprints.FirstOrDefault(Function(s) s.Id = sprintId)
            If closingSprint Is Nothing Then
                Return
            End If

            If closingSprint.Status <> SprintStatus.Active Then
                Throw New InvalidOperationException("Only an active sprint can be completed.")
            End If

            ' ── Validate the closure manifest before making any edits ────────────────
            Dim plannedActionIds As List(Of Guid) =
                closureResult.MarkDoneItemIds _
                    .Concat(closureResult.ReturnToBacklogItemIds) _
                    .Concat(closureResult.CancelItemIds) _
                    .Concat(closureResult.RolloverItemIds) _
                    .ToList()

            ' Rejects the whole manifest before any edit, so a bad request leaves the project
            ' untouched. An id listed twice, even in two different lists, fails the count check:
            ' five ids with one repeated give Distinct 4 against Count 5. Each id must also be an
            ' item of this sprint that is not already Done. An item in no sprint fails too,
            ' because it has no SprintId.
            If plannedActionIds.Distinct.Count() <> plannedActionIds.Count() _
                    OrElse plannedActionIds.Any(
                        Function(id) Not _currentProject.Backlog.Any(
                            Function(b) b.Id = id AndAlso b.SprintId.HasValue AndAlso b.SprintId.Value = sprintId AndAlso b.Status <> SprintItemStatus.Done)) Then
                Throw New ArgumentException(
                    "Each closure action must refer to a different item in this sprint.")
            End If

            ' This query is lazy and runs again at each use, so each use sees the edits made
            ' before it.
            Dim sprintItems = _currentProject.Backlog _
                .Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = sprintId)

            ' ── Close every accepted row ─────────────────────────────────────────────

            For Each id In closureResult.MarkDoneItemIds
                Dim closureItemId = id
                Dim item = _currentProject.Backlog.FirstOrDefault(Function(b) b.Id = closureItemId)

                If item IsNot Nothing Then
                    item.Status = SprintItemStatus.Done
                    item.CompletedDate = Date.Today
                End If
            Next

            ' Runs after the mark-done loop and before any removal, so it counts items done
            ' earlier and items just marked done. For example, 3 points already Done plus 5 marked
            ' now gives 8. Unestimated items add 0.
            closingSprint.CompletedPoints = sprintItems _
                .Where(Function(b) b.Status = SprintItemStatus.Done) _
                .Sum(Function(b) If(b.StoryPoints, 0))

            For Each id In closureResult.ReturnToBacklogItemIds
                Dim closureItemId = id
                Dim item = _currentProject.Backlog.FirstOrDefault(Function(b) b.Id = closureItemId)

                If item IsNot Nothing Then
                    RemoveItemFromSprint(closureItemId)
                End If
            Next

            For Each id In closureResult.CancelItemIds
                Dim closureItemId = id
                Dim item = _currentProject.Backlog.FirstOrDefault(Function(b) b.Id = closureItemId)

                If item IsNot Nothing Then
                    RemoveItemFromSprint(closureItemId)
                    ' Cancelled items are deleted from the project, not just detached.
                    _currentProject.Backlog.Remove(item)
                End If
            Next

            ' The rollover target is the lowest-numbered planned sprint numbered above the closing
            ' one. It is found once, before the rollover loop.
            Dim nextSprint = _currentProject.Sprints _
                .Where(Function(s) s.Status = SprintStatus.Planning AndAlso s.SprintNumber > closingSprint.SprintNumber) _
                .OrderBy(Function(s) s.SprintNumber) _
                .FirstOrDefault()

            For Each id In closureResult.RolloverItemIds
                Dim closureItemId = id

                ' With no later planned sprint, rolled-over items only return to the backlog, and
                ' their RolloverCount is not raised.
                If nextSprint IsNot Nothing Then
                    RollOverItem(closureItemId, nextSprint.Id, _currentProject.Settings.RolloverResetStatus)
                ElseIf _currentProject.Backlog.FirstOrDefault(Function(b) b.Id = closureItemId) IsNot Nothing Then
                    RemoveItemFromSprint(closureItemId)
                End If
            Next

            ' Anything still in the sprint and not Done goes back to the backlog, including items
            ' the manifest never listed. ToList fixes the set before RemoveItemFromSprint clears
            ' their SprintId. Done items keep this sprint's id.
            For Each item In sprintItems.Where(Function(b) b.Status <> SprintItemStatus.Done).ToList()
                RemoveItemFromSprint(item.Id)
            Next

            closingSprint.Status = SprintStatus.Completed
            MarkDirty()
            RaiseEvent SprintCompleted(Me, EventArgs.Empty)
        End Sub

        Public Sub CancelSprint(sprintId As Guid) Implements ISprintProjectService.CancelSprint
            If _currentProject Is Nothing Then
                Return
            End If

            Dim targetSprint = _currentProject.Sprints.FirstOrDefault(Function(s) s.Id = sprintId)
            If targetSprint Is Nothing Then
                Return
            End If

            ' Both planned and active sprints can be cancelled.
            If targetSprint.Status = SprintStatus.Completed OrElse targetSprint.Status = SprintStatus.Cancelled Then
                Throw New InvalidOperationException("A closed sprint cannot be cancelled.")
            End If

            ' Return all assigned items to the backlog pool
            For Each item In _currentProject.Backlog.Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = sprintId)
                ' Every item goes back, Done ones included, and no completed points are recorded.
                item.SprintId = Nothing
                item.Status = SprintItemStatus.Backlog
            Next

            targetSprint.ItemIds.Clear()
            targetSprint.Status = SprintStatus.Cancelled
            MarkDirty()
        End Sub

        ' ── Sprint/item membership ───────────────────────────────────────────────

        Public Sub AssignItemToSprint(itemId As Guid, sprintId As Guid) Implements ISprintProjectService.AssignItemToSprint
            If _currentProject Is Nothing Then
                Return
            End If

            Dim item = _currentProject.Backlog.FirstOrDefault(Function(b) b.Id = itemId)
            If item Is Nothing Then
                Return
            End If

            Dim targetSprint = _currentProject.Sprints.FirstOrDefault(Function(s) s.Id = sprintId)
            ' An unknown sprint throws, while an unknown item above returns quietly.
            If targetSprint Is Nothing OrElse (targetSprint.Status <> SprintStatus.Planning AndAlso targetSprint.Status <> SprintStatus.Active) Then
                Throw New InvalidOperationException("Items can only be assigned to a planned or active sprint.")
            End If

            ' Assigning an item to the sprint it already has changes nothing and does not mark
            ' dirty. For an item with no sprint the comparison is Nothing, which If treats as
            ' false.
            If item.SprintId = sprintId Then
                Return
            End If

            ' Unlike RollOverItem, this move leaves RolloverCount and OriginalSprintId unchanged.
            RemoveMembership(item)

            item.SprintId = sprintId

            If targetSprint IsNot Nothing AndAlso Not targetSprint.ItemIds.Contains(itemId) Then
                targetSprint.ItemIds.Add(itemId)
            End If

            ' Only Backlog is promoted, and any other status is kept.
            If item.Status = SprintItemStatus.Backlog Then
                item.Status = SprintItemStatus.ToDo
            End If

            MarkDirty()
        End Sub

        Public Sub RemoveItemFromSprint(itemId As Guid) Implements ISprintProjectService.RemoveItemFromSprint
            If _currentProject Is Nothing Then
                Return
            End If

            Dim item = _currentProject.Backlog.FirstOrDefault(Function(b) b.Id = itemId)
            If item Is Nothing Then
                Return
            End If

            Dim previousSprintId = item.SprintId

            item.SprintId = Nothing
            ' Status always resets to Backlog, even for a Done item.
            item.Status = SprintItemStatus.Backlog

            If previousSprintId.HasValue Then
                Dim previous = _currentProject.Sprints.FirstOrDefault(Function(s) s.Id = previousSprintId.Value)
                If previous IsNot Nothing Then
                    previous.ItemIds.Remove(itemId)
                End If
            End If

            MarkDirty()
        End Sub

        Public Sub RollOverItem(itemId As Guid, targetSprintId As Guid, resetStatus As Boolean) Implements ISprintProjectService.RollOverItem
            If _currentProject Is Nothing Then
                Return
            End If

            Dim item = _currentProject.Backlog.FirstOrDefault(Function(b) b.Id = itemId)
            If item Is Nothing Then
                Return
            End If

            Dim target = _currentProject.Sprints.FirstOrDefault(Function(s) s.Id = targetSprintId)
            ' The nullable comparison gives Nothing when the item has no sprint, so such an item
            ' passes this check.
            If target Is Nothing OrElse target.Status <> SprintStatus.Planning OrElse item.SprintId = targetSprintId Then
                Throw New InvalidOperationException("Rollover requires a different planned sprint.")
            End If

            ' Only the first rollover records the item's origin, and later rollovers keep it. An
            ' item that was in no sprint leaves it Nothing.
            If item.OriginalSprintId Is Nothing Then
                item.OriginalSprintId = item.SprintId
            End If

            item.RolloverCount += 1

            RemoveMembership(item)

            item.SprintId = targetSprintId

            ' When false, the item keeps its current status into the next sprint.
            If resetStatus Then
                item.Status = SprintItemStatus.ToDo
            End If

            If target IsNot Nothing AndAlso Not target.ItemIds.Contains(itemId) Then
                target.ItemIds.Add(itemId)
            End If

            MarkDirty()
        End Sub

        ' ── Miscellaneous ────────────────────────────────────────────────────────

        Public Sub MarkDirty() Implements ISprintProjectService.MarkDirty
            ' This raises DirtyStateChanged on every call, even when the project is already dirty.
            If _currentProject IsNot Nothing Then
                _hasUnsavedChanges = True
                RaiseEvent DirtyStateChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Private Sub SetProject(project As SprintProject)
            ' Auto-save stops before the swap so the previous project is no longer written.
            ' Callers restart it only once a file path is set. CreateProject sets no path, so a
            ' new project is never auto-saved.
            _fileService.StopAutoSave()

            If _changeTracker IsNot Nothing Then
                _changeTracker.Dispose()
            End If

            _currentProject = project
            ' The new tracker reports edits through MarkDirty. The old one was disposed above so
            ' it can no longer mark the service dirty.
            _changeTracker = New Phantom_Planner.Helpers.ProjectChangeTracker(project, AddressOf MarkDirty)
        End Sub

        Private Sub RemoveMembership(item As BacklogItem)
            If item.SprintId.HasValue Then
                Dim previous = _currentProject.Sprints.FirstOrDefault(
                    Function(s) s.Id = item.SprintId.Value)

                If previous IsNot Nothing Then
                    previous.ItemIds.Remove(item.Id)
                End If
            End If
        End Sub

        ' ── Events ───────────────────────────────────────────────────────────────

        Public Event ProjectLoaded As EventHandler Implements ISprintProjectService.ProjectLoaded
        Public Event ProjectSaved As EventHandler Implements ISprintProjectService.ProjectSaved
        Public Event ProjectClosed As EventHandler Implements ISprintProjectService.ProjectClosed
        Public Event SprintStarted As EventHandler Implements ISprintProjectService.SprintStarted
        Public Event SprintCompleted As EventHandler Implements ISprintProjectService.SprintCompleted
        Public Event DirtyStateChanged As EventHandler Implements ISprintProjectService.DirtyStateChanged

    End Class

End Namespace
