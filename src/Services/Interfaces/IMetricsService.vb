' Declares sprint metric calculations over sprints and backlog items. These cover velocity and its
' average, throughput, predictability, burndown data, scope change, epic forecasts and per-member
' workload.
Imports Phantom_Sprint.Models

Namespace Services.Interfaces

    Public Interface IMetricsService
        Function CalculateVelocity(sprint As Sprint) As Integer
        Function CalculateAverageVelocity(sprints As IEnumerable(Of Sprint), Optional lastN As Integer = 5) As Double
        ''' <summary>
        ''' Returns Double?, so callers must handle Nothing here and in CalculateLeadTime.
        ''' </summary>
        Function CalculateCycleTime(item As BacklogItem) As Double?
        Function CalculateLeadTime(item As BacklogItem) As Double?
        Function CalculateThroughput(sprint As Sprint, backlog As IEnumerable(Of BacklogItem)) As Integer
        Function CalculatePredictability(sprints As IEnumerable(Of Sprint)) As Double
        Function GenerateBurndownData(sprint As Sprint, backlog As IEnumerable(Of BacklogItem)) As BurndownEntry
        Function CalculateSprintScopeChange(sprint As Sprint) As Integer
        Function ForecastSprintsRemaining(epic As Epic, backlog As IEnumerable(Of BacklogItem), averageVelocity As Double) As Integer
        Function CalculateTeamMemberWorkload(memberId As Guid, backlog As IEnumerable(Of BacklogItem)) As Double
    End Interface

End Namespace
