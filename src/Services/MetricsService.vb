' Computes agile metrics for sprints, backlog items, epics and team members from the model objects
' passed in. It keeps no state between calls, so the methods can run in any order. Every method
' answers a Nothing argument with 0 or Nothing instead of throwing. Backlog items are tied to a
' sprint, epic or member by comparing nullable ids, and an item without that id never matches. The
' result of CalculateAverageVelocity fits the averageVelocity parameter of
' ForecastSprintsRemaining.
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace Services

    ''' <summary>
    ''' Implements metric calculations for sprint projects. Uses Nullable(Of) for metrics that may be unavailable.
    ''' </summary>
    Public Class MetricsService
        Implements IMetricsService

        ''' <summary>
        ''' Velocity is read straight from the sprint's completed points, with no check on its
        ''' status.
        ''' </summary>
        Public Function CalculateVelocity(sprint As Sprint) As Integer Implements IMetricsService.CalculateVelocity
            If sprint Is Nothing Then Return 0
            Return sprint.CompletedPoints
        End Function

        Public Function CalculateAverageVelocity(
            sprints As IEnumerable(Of Sprint),
            Optional lastN As Integer = 5) As Double Implements IMetricsService.CalculateAverageVelocity
            If sprints Is Nothing Then Return 0

            ' Only completed sprints count, and ordering by sprint number descending before Take
            ' keeps the most recent ones. With sprints 1 to 8 completed and lastN 5, the average
            ' uses sprints 4 to 8, and a lastN of zero leaves the list empty.
            Dim recent = sprints.Where(Function(s) s.Status = SprintStatus.Completed) _
                                .OrderByDescending(Function(s) s.SprintNumber) _
                                .Take(lastN) _
                                .ToList()

            ' Guards the Average call, which throws on an empty sequence.
            If recent.Count = 0 Then Return 0
            Return recent.Average(Function(s) CDbl(s.CompletedPoints))
        End Function

        Public Function CalculateCycleTime(item As BacklogItem) As Double? Implements IMetricsService.CalculateCycleTime
            If item Is Nothing Then Return Nothing
            ' Cycle time: days from started to completed
            If Not item.StartedDate.HasValue OrElse Not item.CompletedDate.HasValue Then Return Nothing
            ' TotalDays keeps fractional days, so an item started at 09:00 and completed at 21:00
            ' the next day gives 1.5.
            Return (item.CompletedDate.Value - item.StartedDate.Value).TotalDays
        End Function

        Public Function CalculateLeadTime(item As BacklogItem) As Double? Implements IMetricsService.CalculateLeadTime
            If item Is Nothing Then Return Nothing
            ' Lead time: days from created to completed (includes waiting time)
            If Not item.CompletedDate.HasValue Then Return Nothing
            ' CreatedDate is used without a HasValue check, so only the completion date decides
            ' whether lead time exists.
            Return (item.CompletedDate.Value - item.CreatedDate).TotalDays
        End Function

        Public Function CalculateThroughput(sprint As Sprint, backlog As IEnumerable(Of BacklogItem)) As Integer Implements IMetricsService.CalculateThroughput
            If sprint Is Nothing OrElse backlog Is Nothing Then Return 0
            ' SprintId = sprint.Id yields Nothing when the item has no sprint, and If(..., False)
            ' turns that into False so the AndAlso still gets a Boolean.
            Return backlog.Count(Function(b) If(b.SprintId = sprint.Id, False) AndAlso b.Status = SprintItemStatus.Done)
        End Function

        Public Function CalculatePredictability(sprints As IEnumerable(Of Sprint)) As Double Implements IMetricsService.CalculatePredictability
            If sprints Is Nothing Then Return 0

            ' Percentage of committed points actually completed (as a ratio 0.0 - 1.0+)
            ' A value > 1.0 means the team completed more than committed
            Dim committed = sprints.Where(Function(s) s.Status = SprintStatus.Completed AndAlso s.CommittedPoints > 0).ToList()
            If committed.Count = 0 Then Return 0

            ' Averages per-sprint ratios rather than pooled points, so 20 of 25 and 30 of 25 give
            ' (0.8 + 1.2) / 2 = 1.0 regardless of sprint size.
            Return committed.Average(Function(s) CDbl(s.CompletedPoints) / CDbl(s.CommittedPoints))
        End Function

        Public Function GenerateBurndownData(sprint As Sprint, backlog As IEnumerable(Of BacklogItem)) As BurndownEntry Implements IMetricsService.GenerateBurndownData
            If sprint Is Nothing OrElse backlog Is Nothing Then Return Nothing

            Dim sprintItems = backlog.Where(Function(b) If(b.SprintId = sprint.Id, False)).ToList()
            ' Items without an estimate count as zero points here and in the total.
            Dim completedPts = sprintItems.Where(Function(b) b.Status = SprintItemStatus.Done).Sum(Function(b) b.StoryPoints.GetValueOrDefault())
            Dim totalPts = sprintItems.Sum(Function(b) b.StoryPoints.GetValueOrDefault())
            Dim remainingPts = totalPts - completedPts
            ' Scope added since commitment is current total minus committed points. With 20
            ' committed, 25 on the sprint and 10 done, remaining is 15 and added is 5.
            Dim addedPts = totalPts - sprint.CommittedPoints

            ' Days is the whole-day part of the span, so partial days are dropped.
            Dim totalDays = (sprint.EndDate - sprint.StartDate).Days
            Dim elapsedDays = (DateTime.Today - sprint.StartDate).Days
            Dim idealRemaining As Double = 0.0R
            ' A zero-length or inverted sprint leaves the ideal at 0 instead of dividing by zero.
            If totalDays > 0 Then
                ' The ideal line falls linearly from committed points to zero across the sprint,
                ' so 20 committed, 10 days and 4 elapsed give 20 × 0.6 = 12. After the end date
                ' the value turns negative, and the next line clamps it to 0.
                idealRemaining = sprint.CommittedPoints * (1.0R - CDbl(elapsedDays) / CDbl(totalDays))
                idealRemaining = Math.Max(0.0R, idealRemaining)
            End If

            ' One call yields a single entry dated today, one point of a burndown rather than the
            ' whole series.
            Return New BurndownEntry With {
                .Date = DateTime.Today,
                .RemainingPoints = Math.Max(0, remainingPts),
                .CompletedPoints = completedPts,
                .AddedPoints = Math.Max(0, addedPts),
                .IdealRemaining = idealRemaining
            }
        End Function

        Public Function CalculateSprintScopeChange(sprint As Sprint) As Integer Implements IMetricsService.CalculateSprintScopeChange
            If sprint Is Nothing Then Return 0
            If sprint.DailyBurndown Is Nothing OrElse sprint.DailyBurndown.Count = 0 Then Return 0
            ' Scope change is the sum of AddedPoints over every stored daily entry.
            Return sprint.DailyBurndown.Sum(Function(e) e.AddedPoints)
        End Function

        Public Function ForecastSprintsRemaining(epic As Epic, backlog As IEnumerable(Of BacklogItem), averageVelocity As Double) As Integer Implements IMetricsService.ForecastSprintsRemaining
            If epic Is Nothing OrElse backlog Is Nothing Then Return 0

            Dim itemsInEpic = backlog.Where(Function(b) If(b.EpicId = epic.Id, False)) _
                                     .ToList()

            Dim remainingPoints = itemsInEpic.Where(Function(b) b.Status <> SprintItemStatus.Done) _
                                             .Sum(Function(b) b.StoryPoints.GetValueOrDefault())

            ' Checked before velocity so an epic with no open points returns 0 even when there is
            ' no velocity history.
            If remainingPoints <= 0 Then Return 0
            ' -1 signals that work remains but no positive velocity exists to forecast with.
            If averageVelocity <= 0 Then Return -1
            ' Rounds up because a partial sprint still needs a whole sprint, so 23 points at 8 per
            ' sprint is 2.875, giving 3.
            Return CInt(Math.Ceiling(CDbl(remainingPoints) / averageVelocity))
        End Function

        Public Function CalculateTeamMemberWorkload(memberId As Guid, backlog As IEnumerable(Of BacklogItem)) As Double Implements IMetricsService.CalculateTeamMemberWorkload
            If backlog Is Nothing Then Return 0
            ' Workload sums estimated hours on the member's unfinished items. Missing estimates
            ' count as zero, and items with no assignee never match.
            Return backlog.Where(Function(b) If(b.AssigneeId = memberId, False) AndAlso b.Status <> SprintItemStatus.Done).Sum(Function(b) b.EstimatedHours.GetValueOrDefault())
        End Function

    End Class

End Namespace
