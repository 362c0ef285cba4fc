' Sprint closure choices, numbered 0 (RollToNextSprint) to 3 (Cancel).
Namespace ViewModels

    Public Enum ClosureAction
        RollToNextSprint
        ReturnToBacklog
        MarkDone
        Cancel
    End Enum

End Namespace
