' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.Models.Enums), which cannot be had here.
Namespace Models.Enums

    ''' <summary>
    ''' Priority of a task; a higher value is a higher priority.
    ''' </summary>
    Public Enum TaskPriority
        Low
        Medium
        Important
        High
    End Enum

End Namespace
