Namespace Services.Interfaces
    ''' <summary>
    ''' Entry for the recent projects list.
    ''' </summary>
    Public Class RecentProjectEntry
        ''' <summary>
        ''' Strings default to empty rather than Nothing.
        ''' </summary>
        Public Property FilePath As String = String.Empty
        Public Property ProjectName As String = String.Empty
        Public Property Methodology As String = String.Empty
        Public Property LastOpened As Date

    End Class

    ''' <summary>
    ''' Saved window size and position.
    ''' </summary>
    Public Class WindowStateInfo
        ''' <summary>
        ''' A freshly constructed instance is 1400 by 900 at position 100, 50 and not maximized.
        ''' </summary>
        Public Property Width As Double = 1400
        Public Property Height As Double = 900
        Public Property Left As Double = 100
        Public Property Top As Double = 50
        Public Property IsMaximized As Boolean
    End Class

End Namespace
