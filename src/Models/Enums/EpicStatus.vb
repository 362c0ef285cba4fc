' Epic lifecycle states, numbered 0 to 3 in declaration order.
Namespace Models.Enums

    Public Enum EpicStatus
        Proposed
        InProgress
        Done
        Cancelled
    End Enum

End Namespace
