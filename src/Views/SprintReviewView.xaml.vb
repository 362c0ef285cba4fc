Imports System.Windows.Controls

Namespace Views

Partial Public Class SprintReviewView
    Inherits UserControl

    ''' <summary>
    ''' InitializeComponent loads the XAML and must run before named elements are used.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class

End Namespace
