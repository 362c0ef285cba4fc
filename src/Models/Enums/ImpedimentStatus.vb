' Impediment states, taking Integer values 0 to 3 as declared.
Namespace Models.Enums

    Public Enum ImpedimentStatus
        Open
        InProgress
        Resolved
        Escalated
    End Enum

End Namespace
