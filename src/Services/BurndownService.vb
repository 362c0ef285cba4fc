Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace Services
    '''
    ''' Service for calculating and recording burndown data.
    '''
    ''' Burndown tracks remaining work over time during a sprint:
    ''' - Actual Burndown: Records real progress each day
    ''' - Ideal Burndown: Linear interpolation from committed to zero
    ''' - Projection: Predicts if we'll complete before deadline
    '''
    ''' Usage:
    '''   ' Record today's snapshot (call once per day or on stat changes)
    '''   burndownService.RecordDailySnapshot(sprint)
    '''
    '''   ' Get data for chart display
    '''   Dim actual = sprint.DailyBurndown  ' Already stored!
    '''   Dim ideal = burndownService.CalculateIdealBurndown(sprint.CommittedPoints, sprint.StartDate, sprint.EndDate)
    '''
    Public Class BurndownService

        Private ReadOnly _projectService As ISprintProjectService

        Public Sub New(projectService As ISprintProjectService)
            _projectService = projectService
        End Sub

        #Region "Recording Snapshots"

        ''' <summary>
        ''' Record today's burndown snapshot for an active sprint.
        ''' If a snapshot for today already exists, updates it.
        ''' This should be called:
        '''   - Once per day (e.g., on first interaction each day)
        '''   - When sprint statistics change (if you want real-time tracking)
        ''' 
        ''' Calculation:
        '''   - RemainingPoints = TotalSprintPoints - CompletedPoints
        '''   - CompletedPoints = Sum of StoryPoints for ALL Done items in sprint
        '''     (not just completed today — cumulative total)
        '''   - AddedPoints = change in total sprint points since last snapshot
        '''     (items added to sprint mid-sprint)
        ''' </summary>
        Public Sub RecordDailySnapshot(sprint As Sprint)
            ' Does nothing without a sprint or a loaded project.
            If sprint Is Nothing OrElse Not _projectService.IsProjectLoaded Then Exit Sub
            ' Only Active sprints get new entries, so history for other statuses is never touched
            ' here.
            If sprint.Status <> SprintStatus.Active Then Exit Sub

            ' Count all Done items with story points that belong to THIS sprint
            ' This gives us cumulative completed points since sprint start
            Dim sprintItems = _projectService.CurrentProject.Backlog _
                .Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = sprint.Id)
            ' Items without story points count toward neither total, so unestimated work never
            ' moves the actual line.
            Dim totalSprintPoints = sprintItems.Where(Function(b) b.StoryPoints.HasValue).Sum(Function(b) b.StoryPoints.GetValueOrDefault())
            Dim completedPoints = sprintItems _
                .Where(Function(b) b.Status = SprintItemStatus.Done AndAlso b.StoryPoints.HasValue) _
                .Sum(Function(b) b.StoryPoints.GetValueOrDefault())

            ' Remaining = Total committed points minus what's been completed
            Dim remainingPoints = totalSprintPoints - completedPoints

            ' Calculate Ideal remaining for today
            Dim totalDays = CInt((sprint.EndDate - sprint.StartDate).TotalDays)
            ' CInt rounds to the nearest whole number with ties to even, so a time-of-day part in
            ' the dates can shift the day count by one.
            Dim dayNumber = CInt((DateTime.Today - sprint.StartDate).TotalDays)
            Dim idealRemaining As Double = 0
            If totalDays > 0 Then
                ' Uses CommittedPoints, not the current total, so scope added mid-sprint leaves
                ' the ideal line unchanged. Before the start, dayNumber is clamped to 0. Example:
                ' 40 committed over 10 days gives 28 on day 3.
                idealRemaining = sprint.CommittedPoints * (1.0 - (Math.Max(0, dayNumber) / totalDays))
                ' After the end date the ratio exceeds 1; clamping keeps the ideal at 0.
                If idealRemaining < 0 Then idealRemaining = 0
            End If

            ' Calculate scope creep: how many new points were added since last snapshot?
            ' Compare the current total sprint points with what was tracked in the latest entry
            Dim addedPoints As Integer = 0
            If sprint.DailyBurndown.Count > 0 Then
                ' Today's own entry is the latest if it exists, so repeated calls on one day
                ' measure only what was added since the previous call.
                Dim lastEntry = sprint.DailyBurndown.OrderBy(Function(e) e.Date).Last()
                Dim previousTotal = lastEntry.RemainingPoints + lastEntry.CompletedPoints
                ' Previous total is remaining plus completed at that snapshot. Example: 30 then 35
                ' gives 5; removed scope gives 0, never a negative value.
                addedPoints = Math.Max(0, totalSprintPoints - previousTotal)
            End If

            ' Find existing entry for today
            Dim todayEntry = sprint.DailyBurndown.FirstOrDefault(Function(e) e.Date.Date = Date.Today)
            Dim snapshot As New BurndownEntry With {
                .Date = Date.Today,
                .RemainingPoints = remainingPoints,
                .CompletedPoints = completedPoints,
                .AddedPoints = addedPoints,
                .IdealRemaining = idealRemaining
            }

            ' The comparison against zero AddedPoints is deliberate: any new scope forces an
            ' update even if other values match.
            If todayEntry IsNot Nothing Then
                ' Update existing entry — but only if values actually changed
                If todayEntry.RemainingPoints <> snapshot.RemainingPoints OrElse
                   todayEntry.CompletedPoints <> snapshot.CompletedPoints OrElse
                   snapshot.AddedPoints <> 0 OrElse
                   todayEntry.IdealRemaining <> snapshot.IdealRemaining Then
                    todayEntry.RemainingPoints = snapshot.RemainingPoints
                    todayEntry.CompletedPoints = snapshot.CompletedPoints
                    ' Accumulated rather than replaced, because each call measures growth only
                    ' since today's entry was last written.
                    todayEntry.AddedPoints += snapshot.AddedPoints
                    todayEntry.IdealRemaining = snapshot.IdealRemaining
                Else
                    ' Leaving early keeps the project from being flagged as changed when nothing
                    ' changed.
                    Return ' No meaningful change, skip MarkDirty
                End If
            Else
                ' Add new entry
                sprint.DailyBurndown.Add(snapshot)
            End If

            _projectService.MarkDirty()
        End Sub

        #End Region

        #Region "Calculations"

        ''' <summary>
        ''' Calculate the ideal burndown for a sprint as a linear path
        ''' from total sprint points to zero over the sprint duration.
        ''' Used as a reference line in the burndown chart.
        ''' </summary>
        Public Function CalculateIdealBurndown(committedPoints As Integer, sprintStartDate As Date, sprintEndDate As Date) As List(Of BurndownEntry)
            Dim result As New List(Of BurndownEntry)()
            Dim totalDays = CInt((sprintEndDate - sprintStartDate).TotalDays)

            ' A zero or reversed sprint length yields an empty list rather than a division by
            ' zero.
            If totalDays <= 0 Then Return result

            ' Inclusive on both ends, so totalDays + 1 entries. Example: 20 points over 4 days
            ' gives 20, 15, 10, 5, 0.
            For day = 0 To totalDays
                Dim idealRemaining = committedPoints * (1.0 - (day / totalDays))
                result.Add(New BurndownEntry With {
                    .Date = sprintStartDate.AddDays(day),
                    .IdealRemaining = idealRemaining,
                    .RemainingPoints = CInt(idealRemaining),
                    .CompletedPoints = committedPoints - CInt(idealRemaining)
                })
            Next

            Return result
        End Function

        ''' <summary>
        ''' Calculate the projected completion date based on the current
        ''' velocity (points completed per day over recent history).
        ''' Returns Nothing if there isn't enough data to project.
        ''' </summary>
        Public Function CalculateProjection(actualEntries As List(Of BurndownEntry), sprintEndDate As Date) As Date?
            ' Entries must already be in date order; First and Last are taken as given.
            If actualEntries Is Nothing OrElse actualEntries.Count < 2 Then Return Nothing

            ' Calculate average daily completion rate from recorded entries
            Dim firstEntry = actualEntries.First()
            Dim lastEntry = actualEntries.Last()
            Dim daysDiff = (lastEntry.Date - firstEntry.Date).TotalDays
            If daysDiff <= 0 Then Return Nothing

            ' Velocity comes from the drop in remaining points, so scope added mid-range lowers
            ' the measured rate.
            Dim pointsCompleted = firstEntry.RemainingPoints - lastEntry.RemainingPoints
            If pointsCompleted <= 0 Then Return Nothing

            Dim pointsPerDay = pointsCompleted / daysDiff
            ' Example: remaining 40 falls to 25 over 5 days, giving 3 per day; 25 / 3 = 8.33,
            ' rounded up to 9 days after the last entry.
            Dim remainingDays = lastEntry.RemainingPoints / pointsPerDay

            Return lastEntry.Date.AddDays(CInt(Math.Ceiling(remainingDays)))
        End Function

        #End Region

        #Region "Auto-Recording"

        ''' <summary>
        ''' Automatically record a snapshot if the sprint is active and
        ''' today's snapshot hasn't been recorded yet.
        ''' Call this when opening the project or refreshing.
        ''' </summary>
        Public Sub AutoSnapshotIfNeeded()
            ' Repeated calls on one day only rewrite today's entry when its values differ.
            If Not _projectService.IsProjectLoaded Then Exit Sub
            Dim sprint = _projectService.ActiveSprint
            If sprint IsNot Nothing AndAlso sprint.Status = SprintStatus.Active Then
                RecordDailySnapshot(sprint)
            End If
        End Sub

        #End Region

    End Class
End Namespace
