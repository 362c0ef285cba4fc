' Declares report exports, each written to a caller-given file path. The team report is CSV only,
' and the sprint summary, retrospective and release forecast are PDF only. Velocity and backlog
' come as both. The PDF velocity and backlog variants also take the project. The forecast's
' averageVelocity is a Double, matching IMetricsService.CalculateAverageVelocity.
Imports Phantom_Sprint.Models

Namespace Services.Interfaces

    Public Interface ISprintReportService
        Sub ExportSprintSummaryPdf(sprint As Sprint, project As SprintProject, filePath As String)
        Sub ExportVelocityReportCsv(sprints As IEnumerable(Of Sprint), filePath As String)
        Sub ExportVelocityReportPdf(sprints As IEnumerable(Of Sprint), project As SprintProject, filePath As String)
        Sub ExportBacklogReportCsv(backlog As IEnumerable(Of BacklogItem), filePath As String)
        Sub ExportBacklogReportPdf(backlog As IEnumerable(Of BacklogItem), project As SprintProject, filePath As String)
        Sub ExportTeamReportCsv(teamMembers As IEnumerable(Of TeamMember), filePath As String)
        Sub ExportRetrospectiveReportPdf(retrospectives As IEnumerable(Of SprintRetrospective), sprints As IEnumerable(Of Sprint), filePath As String)
        Sub ExportReleaseForecastPdf(epics As IEnumerable(Of Epic), backlog As IEnumerable(Of BacklogItem), averageVelocity As Double, filePath As String)
    End Interface

End Namespace
