' Exposes committed points and capacity as two integer dependency properties, both defaulting to
' 0, as binding targets. The code registers no change callbacks and does no drawing or validation
' of its own.
Imports System.Windows

Namespace Controls
Partial Public Class CapacityGauge
    Inherits System.Windows.Controls.UserControl

    Public Shared ReadOnly CommittedPointsProperty As DependencyProperty =
        DependencyProperty.Register("CommittedPoints", GetType(Integer), GetType(CapacityGauge),
                                    New PropertyMetadata(0))

    Public Shared ReadOnly CapacityProperty As DependencyProperty =
        DependencyProperty.Register("Capacity", GetType(Integer), GetType(CapacityGauge),
                                    New PropertyMetadata(0))

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property CommittedPoints As Integer
        Get
            ' The registration declares Integer with a default of 0, so the stored value unboxes
            ' directly.
            Return CInt(GetValue(CommittedPointsProperty))
        End Get
        Set(value As Integer)
            SetValue(CommittedPointsProperty, value)
        End Set
    End Property

    Public Property Capacity As Integer
        Get
            Return CInt(GetValue(CapacityProperty))
        End Get
        Set(value As Integer)
            SetValue(CapacityProperty, value)
        End Set
    End Property
End Class
End Namespace
