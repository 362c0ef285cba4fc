' Methodology template choices, numbered 0 to 4 in declaration order.
Namespace Models.Enums

    Public Enum MethodologyTemplate
        Scrum
        Kanban
        ExtremeProgramming
        Lean
        Custom
    End Enum

End Namespace
