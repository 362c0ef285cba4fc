' Statuses a sprint item can hold, numbered 0 (Backlog) to 7 (Blocked).
Namespace Models.Enums

    Public Enum SprintItemStatus
        Backlog
        Ready
        ToDo
        InProgress
        InReview
        Testing
        Done
        Blocked
    End Enum

End Namespace
