' Team roles numbered 0 (Developer) to 6 (Other), in declaration order.
Namespace Models.Enums

    Public Enum TeamRole
        Developer
        Tester
        Designer
        ScrumMaster
        ProductOwner
        DevOps
        Other
    End Enum

End Namespace
