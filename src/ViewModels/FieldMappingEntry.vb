' Plain data holder pairing a source field with a target field and free-text notes.
Namespace ViewModels
    Public Class FieldMappingEntry
        Public Property SourceField As String
        Public Property TargetField As String
        Public Property Notes As String
    End Class
End Namespace
