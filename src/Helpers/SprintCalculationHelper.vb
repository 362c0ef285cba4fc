Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums

Namespace Helpers
Public Class SprintCalculationHelper

    ''' <summary>
    ''' Calculate ideal burndown line (linear from committed points to zero)
    ''' Returns list of BurndownEntry with only Date and IdealRemaining populated
    ''' </summary>
    Public Shared Function CalculateIdealBurndown(committedPoints As Integer, sprintDays As Integer) As List(Of BurndownEntry)
        Dim burndown As New List(Of BurndownEntry)()

        If sprintDays <= 0 Then
            Return burndown
        End If

        ' VB's "/" always divides as floating point. For example, 20 points over 8 days reduces by
        ' 2.5 per day.
        Dim dailyReduction As Double = committedPoints / sprintDays

        ' The inclusive bound yields sprintDays + 1 entries, from full commitment down to exactly
        ' zero. Dates run backwards so the last entry is today.
        For i As Integer = 0 To sprintDays
            burndown.Add(New BurndownEntry() With {
                .Date = DateTime.Today.AddDays(i - sprintDays),  ' Approximate dates
                .IdealRemaining = committedPoints - (dailyReduction * i),
                .RemainingPoints = 0,
                .CompletedPoints = 0,
                .AddedPoints = 0
            })
        Next

        Return burndown
    End Function

    ''' <summary>
    ''' Compare recent velocities to determine trend
    ''' </summary>
    Public Shared Function CalculateVelocityTrend(velocities As List(Of Integer)) As String
        If velocities Is Nothing OrElse velocities.Count < 3 Then
            Return "N/A"
        End If

        ' Integer halving gives the extra item to the second half. With 5 velocities, the first 2
        ' are compared against the last 3.
        Dim firstHalfAvg As Double = velocities.Take(velocities.Count \ 2).Average()
        Dim secondHalfAvg As Double = velocities.Skip(velocities.Count \ 2).Average()

        ' A ±10% band counts as stable. With a first-half average of 20, above 22 is Increasing
        ' and below 18 is Decreasing.
        If secondHalfAvg > firstHalfAvg * 1.1 Then
            Return "Increasing"
        ElseIf secondHalfAvg < firstHalfAvg * 0.9 Then
            Return "Decreasing"
        Else
            Return "Stable"
        End If
    End Function

    ''' <summary>
    ''' Calculate predictability (committed vs completed ratio)
    ''' </summary>
    Public Shared Function CalculatePredictability(sprints As List(Of Sprint)) As Double
        If sprints Is Nothing OrElse sprints.Count = 0 Then
            Return 0
        End If

        ' Sprints with no commitment are skipped to avoid dividing by zero. Overdelivery gives
        ' ratios above 1.
        Dim ratios = (From s In sprints
                     Where s.CommittedPoints > 0
                     Select CDbl(s.CompletedPoints) / CDbl(s.CommittedPoints)).ToList()

        Return If(ratios.Count > 0, ratios.Average(), 0)
    End Function

    ''' <summary>
    ''' Calculate total team capacity for next sprint
    ''' </summary>
    Public Shared Function CalculateCapacity(members As List(Of TeamMember)) As Double
        If members Is Nothing Then
            Return 0
        End If

        ' Inactive members add nothing, and an empty list gives 0.
        Return members.Where(Function(m) m.IsActive).Sum(Function(m) m.DefaultCapacityHours)
    End Function
End Class
End Namespace
