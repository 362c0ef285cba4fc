' Translates Phantom Planner tasks into Phantom Sprint terms during import: it maps task status to
' sprint item status and guesses a backlog item type from keywords. Both methods are stateless and
' shared, and any value they do not recognise resolves to a default (Backlog, or UserStory).
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Sprint.Models.Enums

Namespace Helpers
Public Class ImportMappingHelper

    ''' <summary>
    ''' Maps Phantom Planner TaskItem status to SprintItemStatus
    ''' </summary>
    Public Shared Function MapTaskStatus(phantomStatus As TaskStatus) As SprintItemStatus
        ' Same-named statuses map one to one. The sprint-only statuses, such as Ready and Testing,
        ' are never produced here.
        Select Case phantomStatus
            Case TaskStatus.Backlog
                Return SprintItemStatus.Backlog
            Case TaskStatus.ToDo
                Return SprintItemStatus.ToDo
            Case TaskStatus.InProgress
                Return SprintItemStatus.InProgress
            Case TaskStatus.InReview
                Return SprintItemStatus.InReview
            Case TaskStatus.Done
                Return SprintItemStatus.Done
            Case TaskStatus.Blocked
                Return SprintItemStatus.Blocked
            ' Any TaskStatus value without a case above is imported as Backlog rather than being
            ' rejected.
            Case Else
                Return SprintItemStatus.Backlog
        End Select
    End Function

    ''' <summary>
    ''' Guess backlog item type from Phantom Planner task (keyword heuristic on title, description and tags)
    ''' </summary>
    Public Shared Function GuessItemTypeFromPhantomTask(task As TaskItem) As BacklogItemType
        ' Default to UserStory
        Dim titleLower = If(task.Title, String.Empty).ToLowerInvariant()
        Dim descLower = If(task.Description, String.Empty).ToLowerInvariant()
        ' The space keeps the last word of the title from joining the first word of the
        ' description into one false keyword.
        Dim allText = titleLower & " " & descLower

        ' Include tags if available
        If task.Tags IsNot Nothing Then
            ' Tags are joined with spaces so that each tag can match a keyword on its own.
            Dim tagsText = String.Join(" ", task.Tags).ToLowerInvariant()
            allText &= " " & tagsText
        End If

        ' Matching is by substring and in this fixed order, so the first group that hits wins.
        ' "Refactor and fix login" becomes Bug, not TechnicalDebt, and a title with "prefix" also
        ' counts as Bug because it contains "fix".
        If allText.Contains("bug") OrElse allText.Contains("defect") OrElse allText.Contains("fix") Then
            Return BacklogItemType.Bug
        ElseIf allText.Contains("tech debt") OrElse allText.Contains("technical debt") OrElse allText.Contains("refactor") Then
            Return BacklogItemType.TechnicalDebt
        ElseIf allText.Contains("spike") OrElse allText.Contains("research") OrElse allText.Contains("investigate") Then
            Return BacklogItemType.Spike
        ElseIf allText.Contains("chore") OrElse allText.Contains("maintenance") Then
            Return BacklogItemType.Chore
        End If

        ' Text with no keyword from any group, including an empty title and description, defaults
        ' to UserStory.
        Return BacklogItemType.UserStory
    End Function

End Class
End Namespace
