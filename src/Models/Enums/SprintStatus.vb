' Sprint states from Planning (0) through Cancelled (4), in declaration order.
Namespace Models.Enums

    Public Enum SprintStatus
        Planning
        Active
        Review
        Completed
        Cancelled
    End Enum

End Namespace
