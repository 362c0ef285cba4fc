' Holds an epic's name and its completed and total points as dependency properties, defaulting to
' an empty string and 0, for bindings to display. The code registers no change callbacks and
' computes no ratio between the two counts.
Imports System.Windows

Namespace Controls
Partial Public Class EpicProgressBar
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' With the String.Empty default, the getter returns an empty string rather than Nothing until
    ''' a name is set.
    ''' </summary>
    Public Shared ReadOnly EpicNameProperty As DependencyProperty =
        DependencyProperty.Register("EpicName", GetType(String), GetType(EpicProgressBar),
                                    New PropertyMetadata(String.Empty))

    Public Shared ReadOnly CompletedPointsProperty As DependencyProperty =
        DependencyProperty.Register("CompletedPoints", GetType(Integer), GetType(EpicProgressBar),
                                    New PropertyMetadata(0))

    Public Shared ReadOnly TotalPointsProperty As DependencyProperty =
        DependencyProperty.Register("TotalPoints", GetType(Integer), GetType(EpicProgressBar),
                                    New PropertyMetadata(0))

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property EpicName As String
        Get
            Return CStr(GetValue(EpicNameProperty))
        End Get
        Set(value As String)
            SetValue(EpicNameProperty, value)
        End Set
    End Property

    Public Property CompletedPoints As Integer
        Get
            Return CInt(GetValue(CompletedPointsProperty))
        End Get
        Set(value As Integer)
            SetValue(CompletedPointsProperty, value)
        End Set
    End Property

    Public Property TotalPoints As Integer
        Get
            Return CInt(GetValue(TotalPointsProperty))
        End Get
        Set(value As Integer)
            SetValue(TotalPointsProperty, value)
        End Set
    End Property
End Class
End Namespace
