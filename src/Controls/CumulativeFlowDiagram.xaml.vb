' Draws a simplified cumulative flow view as one stacked bar per data point, stacking six states
' bottom to top: backlog, to do, in progress, in review, testing and done. Replacing the bound
' collection, changing it or resizing the control all lead to a full redraw. Each redraw clears
' the canvas and finds the largest total across all points. It scales every bar against that
' total, so the busiest point fills the plot height.
Imports Phantom_Sprint.ViewModels
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Controls
''' <summary>
''' Code-behind for the CumulativeFlowDiagram UserControl.
''' Draws a simplified proportional area chart using Canvas rectangles.
''' </summary>
Partial Public Class CumulativeFlowDiagram
    Inherits System.Windows.Controls.UserControl

    Public Shared ReadOnly CfdDataProperty As DependencyProperty =
        DependencyProperty.Register("CfdData", GetType(ObservableCollection(Of CfdDataPoint)), GetType(CumulativeFlowDiagram),
                                    New PropertyMetadata(Nothing, AddressOf OnDataChanged))

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property CfdData As ObservableCollection(Of CfdDataPoint)
        Get
            Return CType(GetValue(CfdDataProperty), ObservableCollection(Of CfdDataPoint))
        End Get
        Set(value As ObservableCollection(Of CfdDataPoint))
            SetValue(CfdDataProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Moves the collection-change handler from the old collection to the new one, so only the
    ''' currently bound collection triggers redraws, then redraws at once.
    ''' </summary>
    Private Shared Sub OnDataChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim cfd As CumulativeFlowDiagram = TryCast(d, CumulativeFlowDiagram)
        If cfd Is Nothing Then Return

        Dim oldCollection As INotifyCollectionChanged = TryCast(e.OldValue, INotifyCollectionChanged)
        If oldCollection IsNot Nothing Then
            RemoveHandler oldCollection.CollectionChanged, AddressOf cfd.OnCollectionChanged
        End If

        Dim newCollection As INotifyCollectionChanged = TryCast(e.NewValue, INotifyCollectionChanged)
        If newCollection IsNot Nothing Then
            AddHandler newCollection.CollectionChanged, AddressOf cfd.OnCollectionChanged
        End If

        cfd.RedrawChart()
    End Sub

    Private Sub OnCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        RedrawChart()
    End Sub

    Private Sub RedrawChart()
        If ChartCanvas Is Nothing Then Return
        ChartCanvas.Children.Clear()

        ' A missing or empty data set leaves the canvas blank, with no axes drawn.
        If CfdData Is Nothing OrElse CfdData.Count = 0 Then Return

        Dim canvasWidth As Double = ChartCanvas.ActualWidth
        Dim canvasHeight As Double = ChartCanvas.ActualHeight

        ' Both sizes are 0 before the first layout pass, and the SizeChanged handler redraws once
        ' they are known.
        If canvasWidth <= 0 OrElse canvasHeight <= 0 Then Return

        Dim margin As Double = 40
        Dim chartWidth As Double = canvasWidth - margin * 2
        Dim chartHeight As Double = canvasHeight - margin * 2
        ' A canvas of 80 or less on a side leaves no plot area, and a bar of negative size throws.
        If chartWidth <= 0 OrElse chartHeight <= 0 Then Return

        ' Draw axes
        DrawLine(ChartCanvas, margin, margin + chartHeight, margin + chartWidth, margin + chartHeight, Brushes.Gray, 1)
        DrawLine(ChartCanvas, margin, margin, margin, margin + chartHeight, Brushes.Gray, 1)

        ' Find max total count across all states for scaling
        Dim maxTotal As Integer = 0
        For Each point In CfdData
            Dim total As Integer = point.BacklogCount + point.ToDoCount + point.InProgressCount + point.InReviewCount + point.TestingCount + point.DoneCount
            If total > maxTotal Then
                maxTotal = total
            End If
        Next

        ' When every count is zero, 1 avoids a division by zero; all heights then come out 0 and
        ' no rectangles are drawn.
        If maxTotal = 0 Then maxTotal = 1

        ' Draw proportional bars for each day
        Dim barCount As Integer = CfdData.Count
        ' Colors are picked by state position, so this list must match the order and length of
        ' stateCounts below.
        Dim stateColors As New List(Of Brush) From {Brushes.Gray, Brushes.SteelBlue, Brushes.DodgerBlue, Brushes.Orange, Brushes.MediumPurple, Brushes.SeaGreen}

        For i As Integer = 0 To barCount - 1
            Dim point As CfdDataPoint = CfdData(i)
            Dim stateCounts As Integer() = {point.BacklogCount, point.ToDoCount, point.InProgressCount, point.InReviewCount, point.TestingCount, point.DoneCount}

            ' Bar centers spread evenly from the left axis to the plot's right edge, and Max(...,
            ' 1) keeps a single point from dividing by zero. With margin 40, a 400-wide plot and 5
            ' points, the centers fall at 40, 140, 240, 340 and 440.
            Dim xPos As Double = margin + (CDbl(i) / System.Math.Max(barCount - 1, 1)) * chartWidth
            ' Each bar takes 80% of an equal share of the width, so 400 / 5 * 0.8 = 80. Because
            ' bars are centered on xPos, the first and last overhang the plot edges by half a
            ' width.
            Dim barWidth As Double = chartWidth / barCount * 0.8
            Dim yBase As Double = margin + chartHeight

            ' Draw stacked sub-bars for each state
            For s As Integer = 0 To stateCounts.Length - 1
                ' Heights are relative to maxTotal, not the point's own total, so the stack height
                ' shows that point's total. With maxTotal 20 and chartHeight 200, a count of 5
                ' gives 50.
                Dim barHeight As Double = CDbl(stateCounts(s)) / CDbl(maxTotal) * chartHeight
                If barHeight > 0 Then
                    ' Canvas.SetTop takes the top edge, so yBase moves up by the height before
                    ' placement and the next state stacks directly above.
                    yBase -= barHeight

                    Dim rect As New System.Windows.Shapes.Rectangle With {
                        .Width = barWidth,
                        .Height = barHeight,
                        .Fill = stateColors(s),
                        .Opacity = 0.7
                    }
                    Canvas.SetLeft(rect, xPos - barWidth / 2)
                    Canvas.SetTop(rect, yBase)
                    ChartCanvas.Children.Add(rect)
                End If
            Next
        Next
    End Sub

    Private Function DrawLine(canvas As Canvas, x1 As Double, y1 As Double, x2 As Double, y2 As Double,
                              stroke As Brush, thickness As Double) As System.Windows.Shapes.Line
        Dim line As New System.Windows.Shapes.Line With {
            .X1 = x1, .Y1 = y1,
            .X2 = x2, .Y2 = y2,
            .Stroke = stroke,
            .StrokeThickness = thickness
        }
        canvas.Children.Add(line)
        Return line
    End Function

    ''' <summary>
    ''' Redraws on every size change, including the first layout.
    ''' </summary>
    Private Sub CumulativeFlowDiagram_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        RedrawChart()
    End Sub
End Class
End Namespace
