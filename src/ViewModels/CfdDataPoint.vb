' Carries, for one sprint index and label, how many items sit in each workflow state from backlog
' through done.
Namespace ViewModels
Public Class CfdDataPoint
    Public Property SprintIndex As Integer
    Public Property Label As String
    Public Property BacklogCount As Integer
    Public Property ToDoCount As Integer
    Public Property InProgressCount As Integer
    Public Property InReviewCount As Integer
    Public Property TestingCount As Integer
    Public Property DoneCount As Integer
End Class
End Namespace
