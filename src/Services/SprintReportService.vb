' Turns sprint, backlog, team, retrospective and epic data into plain-text reports in a
' StringBuilder. CSV reports build each row with CsvReport.Row and write it with
' File.WriteAllText. PDF reports pass the whole text to PdfReport.Write, with the first line of
' that text as the title. Sprint and epic sections pick their items by matching the nullable
' SprintId or EpicId and skip items where that value is unset. Velocity reports use only sprints
' whose status is Completed, ordered by end date.
Imports System.Text
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums

Namespace Services
Public Class SprintReportService
    Implements Interfaces.ISprintReportService

    Public Sub ExportSprintSummaryPdf(sprint As Sprint, project As SprintProject, filePath As String) Implements Interfaces.ISprintReportService.ExportSprintSummaryPdf
        ' Gather sprint data
        Dim sb As New StringBuilder()
        sb.AppendLine($"Sprint Summary: {sprint.Name}")
        sb.AppendLine($"Goal: {sprint.Goal}")
        sb.AppendLine($"Dates: {sprint.StartDate:yyyy-MM-dd} to {sprint.EndDate:yyyy-MM-dd}")
        sb.AppendLine($"Status: {sprint.Status}")
        sb.AppendLine($"Committed: {sprint.CommittedPoints} pts")
        sb.AppendLine($"Completed: {sprint.CompletedPoints} pts")
        sb.AppendLine($"Velocity: {sprint.Velocity}")
        sb.AppendLine()

        ' The query is deferred and runs twice, once for Done items and once for all others.
        ' Because the two filters are complements, each matching item appears in exactly one list.
        Dim sprintItems = project.Backlog.Where(Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = sprint.Id)
        sb.AppendLine("Completed Items:")
        For Each item In sprintItems.Where(Function(b) b.Status = SprintItemStatus.Done)
            ' Items without story points are shown as 0 pts.
            sb.AppendLine($"  [Done] {item.Title} ({item.StoryPoints.GetValueOrDefault()} pts)")
        Next
        sb.AppendLine()

        sb.AppendLine("Incomplete Items:")
        For Each item In sprintItems.Where(Function(b) b.Status <> SprintItemStatus.Done)
            sb.AppendLine($"  [{item.Status}] {item.Title} ({item.StoryPoints.GetValueOrDefault()} pts)")
        Next

        ' The query is deferred, so both Count and the loop below run the filter over Impediments.
        Dim impediments = project.Impediments.Where(Function(imp) imp.SprintId.HasValue AndAlso imp.SprintId.Value = sprint.Id)
        sb.AppendLine()
        sb.AppendLine($"Impediments: {impediments.Count()}")
        For Each imp In impediments
            sb.AppendLine($"  [{imp.Status}] {imp.Title}")
        Next

        Dim text As String = sb.ToString()
        ' AppendLine ends each line with Environment.NewLine, so splitting on it gives the first
        ' line, "Sprint Summary: <name>", as the title.
        Dim title As String = text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)(0)
        Phantom_Planner.Services.PdfReport.Write(title, text, filePath)
    End Sub

    Public Sub ExportVelocityReportCsv(sprints As IEnumerable(Of Sprint), filePath As String) Implements Interfaces.ISprintReportService.ExportVelocityReportCsv
        Dim sb As New StringBuilder()
        sb.AppendLine("Sprint,Start Date,End Date,Committed,Completed,Velocity")
        ' Only Completed sprints are written, oldest end date first, so rows appear in
        ' chronological order.
        For Each sprint In sprints.Where(Function(s) s.Status = SprintStatus.Completed).OrderBy(Function(s) s.EndDate)
            sb.AppendLine(Phantom_Planner.Services.CsvReport.Row(sprint.Name, sprint.StartDate.ToString("yyyy-MM-dd"), sprint.EndDate.ToString("yyyy-MM-dd"), sprint.CommittedPoints, sprint.CompletedPoints, sprint.Velocity))
        Next
        ' WriteAllText replaces any existing file at filePath.
        IO.File.WriteAllText(filePath, sb.ToString())
    End Sub

    Public Sub ExportVelocityReportPdf(sprints As IEnumerable(Of Sprint), project As SprintProject, filePath As String) Implements Interfaces.ISprintReportService.ExportVelocityReportPdf
        Dim sb As New StringBuilder()
        sb.AppendLine("Velocity Report")
        sb.AppendLine($"Project: {project.Name}")
        sb.AppendLine()

        Dim completed = sprints.Where(Function(s) s.Status = SprintStatus.Completed).OrderBy(Function(s) s.EndDate).ToList()
        ' Negative widths left-align and positive widths right-align. A name longer than 20
        ' characters is not cut and pushes the other columns right.
        sb.AppendLine($"{"Sprint",-20} {"Committed",10} {"Completed",10} {"Velocity",10}")
        sb.AppendLine(New String("-"c, 52))
        For Each sprint In completed
            sb.AppendLine($"{sprint.Name,-20} {sprint.CommittedPoints,10} {sprint.CompletedPoints,10} {sprint.Velocity,10}")
        Next

        ' Average throws on an empty sequence, so both summary lines are written only when at
        ' least one sprint is completed.
        If completed.Count > 0 Then
            sb.AppendLine()
            ' The average is taken over CompletedPoints, not the Velocity property. For example,
            ' sprints completing 8 and 12 points give 10.0.
            sb.AppendLine($"Average Velocity: {completed.Average(Function(s) CDbl(s.CompletedPoints)):F1}")
            ' Predictability is the mean of each sprint's completed-to-committed ratio. Sprints
            ' with zero commitment are skipped to avoid dividing by zero, and DefaultIfEmpty(0)
            ' gives 0 when every sprint is skipped. For example, 8/10 and 12/10 average to 1.0,
            ' shown as 100 percent by P0.
            Dim predictability = completed.Where(Function(s) s.CommittedPoints > 0).Select(Function(s) CDbl(s.CompletedPoints) / CDbl(s.CommittedPoints)).DefaultIfEmpty(0).Average()
            sb.AppendLine($"Predictability: {predictability:P0}")
        End If

        Dim text As String = sb.ToString()
        Dim title As String = text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)(0)
        Phantom_Planner.Services.PdfReport.Write(title, text, filePath)
    End Sub

    Public Sub ExportBacklogReportCsv(backlog As IEnumerable(Of BacklogItem), filePath As String) Implements Interfaces.ISprintReportService.ExportBacklogReportCsv
        Dim sb As New StringBuilder()
        sb.AppendLine("Title,Type,Status,Priority,Story Points,Epic,Assignee,Created,Due Date,Rollover Count")
        For Each item In backlog
            ' A missing due date becomes an empty field. The other nullable values are passed to
            ' CsvReport.Row as they are.
            sb.AppendLine(Phantom_Planner.Services.CsvReport.Row(item.Title, item.ItemType, item.Status, item.Priority, item.StoryPoints, item.EpicId, item.AssigneeId, item.CreatedDate.ToString("yyyy-MM-dd"), If(item.DueDate.HasValue, item.DueDate.Value.ToString("yyyy-MM-dd"), ""), item.RolloverCount))
        Next
        IO.File.WriteAllText(filePath, sb.ToString())
    End Sub

    Public Sub ExportBacklogReportPdf(backlog As IEnumerable(Of BacklogItem), project As SprintProject, filePath As String) Implements Interfaces.ISprintReportService.ExportBacklogReportPdf
        Dim sb As New StringBuilder()
        sb.AppendLine("Backlog Report")
        sb.AppendLine($"Project: {project.Name}")
        ' Count() enumerates backlog once, and the loop below enumerates it again.
        sb.AppendLine($"Total Items: {backlog.Count()}")
        sb.AppendLine()
        sb.AppendLine($"{"Title",-40} {"Type",-12} {"Status",-12} {"Points",6}")
        sb.AppendLine(New String("-"c, 72))
        For Each item In backlog
            ' A title longer than 40 characters is not cut and shifts the later columns.
            sb.AppendLine($"{item.Title,-40} {item.ItemType,-12} {item.Status,-12} {item.StoryPoints.GetValueOrDefault(),6}")
        Next
        Dim text As String = sb.ToString()
        Dim title As String = text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)(0)
        Phantom_Planner.Services.PdfReport.Write(title, text, filePath)
    End Sub

    Public Sub ExportTeamReportCsv(teamMembers As IEnumerable(Of TeamMember), filePath As String) Implements Interfaces.ISprintReportService.ExportTeamReportCsv
        Dim sb As New StringBuilder()
        sb.AppendLine("Name,Role,Email,Active,Capacity (hrs)")
        For Each member In teamMembers
            sb.AppendLine(Phantom_Planner.Services.CsvReport.Row(member.FullName, member.Role, member.Email, member.IsActive, member.DefaultCapacityHours))
        Next
        IO.File.WriteAllText(filePath, sb.ToString())
    End Sub

    Public Sub ExportRetrospectiveReportPdf(retrospectives As IEnumerable(Of SprintRetrospective), sprints As IEnumerable(Of Sprint), filePath As String) Implements Interfaces.ISprintReportService.ExportRetrospectiveReportPdf
        Dim sb As New StringBuilder()
        sb.AppendLine("Retrospective Report")
        sb.AppendLine()
        For Each retro In retrospectives
            ' Each retrospective looks up its sprint by Id with a linear search; if none is found,
            ' the heading uses "Unknown Sprint".
            Dim sprint = sprints.FirstOrDefault(Function(s) s.Id = retro.SprintId)
            Dim name = If(sprint IsNot Nothing, sprint.Name, "Unknown Sprint")
            sb.AppendLine($"--- {name} ({retro.Date:yyyy-MM-dd}) ---")
            If retro.TeamMood.HasValue Then sb.AppendLine($"Team Mood: {retro.TeamMood.Value}/5")
            sb.AppendLine()
            sb.AppendLine("Went Well:")
            ' A null list writes only its heading, so every section keeps the same three headings.
            If retro.WentWell IsNot Nothing Then
                For Each item In retro.WentWell
                    sb.AppendLine($"  + {item.Text} (votes: {item.Votes})")
                Next
            End If
            sb.AppendLine("To Improve:")
            If retro.ToImprove IsNot Nothing Then
                For Each item In retro.ToImprove
                    sb.AppendLine($"  - {item.Text} (votes: {item.Votes})")
                Next
            End If
            sb.AppendLine("Action Items:")
            If retro.ActionItems IsNot Nothing Then
                For Each item In retro.ActionItems
                    ' Completed action items are marked [x] and open ones [ ].
                    Dim check = If(item.IsCompleted, "[x]", "[ ]")
                    sb.AppendLine($"  {check} {item.Text}")
                Next
            End If
            sb.AppendLine()
        Next
        Dim text As String = sb.ToString()
        Dim title As String = text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)(0)
        Phantom_Planner.Services.PdfReport.Write(title, text, filePath)
    End Sub

    Public Sub ExportReleaseForecastPdf(epics As IEnumerable(Of Epic), backlog As IEnumerable(Of BacklogItem), averageVelocity As Double, filePath As String) Implements Interfaces.ISprintReportService.ExportReleaseForecastPdf
        Dim sb As New StringBuilder()
        sb.AppendLine("Release Forecast Report")
        sb.AppendLine($"Average Velocity: {averageVelocity:F1} pts/sprint")
        sb.AppendLine()
        For Each epic In epics
            Dim epicItems = backlog.Where(Function(b) b.EpicId.HasValue AndAlso b.EpicId.Value = epic.Id)
            ' Only items that have story points are counted. Done points are a subset of the
            ' total, so remaining points cannot be negative from this data.
            Dim totalPoints = epicItems.Where(Function(b) b.StoryPoints.HasValue).Sum(Function(b) b.StoryPoints.GetValueOrDefault())
            Dim donePoints = epicItems.Where(Function(b) b.Status = SprintItemStatus.Done AndAlso b.StoryPoints.HasValue).Sum(Function(b) b.StoryPoints.GetValueOrDefault())
            Dim remainingPoints = totalPoints - donePoints
            ' When nothing remains the estimate is "0". Otherwise it is remaining points divided
            ' by average velocity, rounded up: 23 points at 10 per sprint gives 2.3, which becomes
            ' 3. A velocity of zero or below gives "unknown".
            Dim sprintEstimate = If(remainingPoints <= 0, "0", If(averageVelocity > 0, Math.Ceiling(remainingPoints / averageVelocity).ToString(), "unknown"))
            sb.AppendLine($"Epic: {epic.Name}")
            sb.AppendLine($"  Status: {epic.Status}")
            ' Progress is done points over total points as a percentage; for example, 30 of 40
            ' gives 75. An epic with no pointed items shows 0 rather than dividing by zero.
            sb.AppendLine($"  Progress: {donePoints}/{totalPoints} pts ({If(totalPoints > 0, (CDbl(donePoints) / CDbl(totalPoints) * 100).ToString("F0"), "0")}%)")
            sb.AppendLine($"  Remaining: {remainingPoints} pts (~{sprintEstimate} sprints)")
            If epic.TargetDate.HasValue Then sb.AppendLine($"  Target: {epic.TargetDate.Value:yyyy-MM-dd}")
            sb.AppendLine()
        Next
        Dim text As String = sb.ToString()
        Dim title As String = text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)(0)
        ' The title is the first line, "Release Forecast Report".
        Phantom_Planner.Services.PdfReport.Write(title, text, filePath)
    End Sub
End Class
End Namespace
