' Kinds of backlog item, numbered 0 to 5 in declaration order.
Namespace Models.Enums

    Public Enum BacklogItemType
        UserStory
        Task
        Bug
        TechnicalDebt
        Spike
        Chore
    End Enum

End Namespace
