' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.Models.Enums), which cannot be had here.
Namespace Models.Enums

    ''' <summary>
    ''' Status of a planner task.
    ''' </summary>
    Public Enum TaskStatus
        NotStarted
        ToDo
        InProgress
        InReview
        Done
        Blocked
        Backlog
    End Enum

End Namespace
