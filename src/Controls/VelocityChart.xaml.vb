' Draws a sprint velocity bar chart onto the named canvas ChartCanvas, and builds every shape
' again from scratch on each redraw. Five dependency properties feed the chart, and a change to
' any of them goes through OnDataChanged. That handler moves the CollectionChanged subscription
' from the old collection to the new one, so edits inside a bound ObservableCollection also redraw
' the chart. Size changes redraw it too. RedrawChart clears the canvas, sets a plot area inset 40
' units on every side and draws the axes. It then draws either paired committed/completed bars or
' single velocity bars with an optional dashed average line.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Collections.Specialized
Imports Phantom_Sprint.ViewModels

Namespace Controls

    ''' <summary>
    ''' A simple vector chart for visualizing sprint velocity.
    ''' </summary>
Public Partial Class VelocityChart
    Inherits UserControl

    ''' <summary>
    ''' All five properties register the same OnDataChanged callback, so changing any one of them
    ''' rebuilds the whole chart.
    ''' </summary>
    Public Shared ReadOnly VelocityDataProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(VelocityData),
            GetType(ObservableCollection(Of ChartPoint)),
            GetType(VelocityChart),
            New PropertyMetadata(Nothing, AddressOf OnDataChanged))

    Public Shared ReadOnly AverageLineProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(AverageLine),
            GetType(ObservableCollection(Of ChartPoint)),
            GetType(VelocityChart),
            New PropertyMetadata(Nothing, AddressOf OnDataChanged))

    Public Shared ReadOnly CommittedDataProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(CommittedData),
            GetType(ObservableCollection(Of ChartPoint)),
            GetType(VelocityChart),
            New PropertyMetadata(Nothing, AddressOf OnDataChanged))

    Public Shared ReadOnly CompletedDataProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(CompletedData),
            GetType(ObservableCollection(Of ChartPoint)),
            GetType(VelocityChart),
            New PropertyMetadata(Nothing, AddressOf OnDataChanged))

    ''' <summary>
    ''' Defaults to False, so the velocity view is drawn unless a comparison is requested.
    ''' </summary>
    Public Shared ReadOnly ShowComparisonProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(ShowComparison),
            GetType(Boolean),
            GetType(VelocityChart),
            New PropertyMetadata(False, AddressOf OnDataChanged))

Public Sub New()
        InitializeComponent()
    End Sub

Public Property VelocityData As ObservableCollection(Of ChartPoint)
        Get
            Return GetValue(VelocityDataProperty)
        End Get
        Set(value As ObservableCollection(Of ChartPoint))
            SetValue(VelocityDataProperty, value)
        End Set
    End Property

Public Property AverageLine As ObservableCollection(Of ChartPoint)
        Get
            Return GetValue(AverageLineProperty)
        End Get
        Set(value As ObservableCollection(Of ChartPoint))
            SetValue(AverageLineProperty, value)
        End Set
    End Property

Public Property CommittedData As ObservableCollection(Of ChartPoint)
        Get
            Return GetValue(CommittedDataProperty)
        End Get
        Set(value As ObservableCollection(Of ChartPoint))
            SetValue(CommittedDataProperty, value)
        End Set
    End Property

Public Property CompletedData As ObservableCollection(Of ChartPoint)
        Get
            Return GetValue(CompletedDataProperty)
        End Get
        Set(value As ObservableCollection(Of ChartPoint))
            SetValue(CompletedDataProperty, value)
        End Set
    End Property

Public Property ShowComparison As Boolean
        Get
            Return GetValue(ShowComparisonProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowComparisonProperty, value)
        End Set
    End Property

''' <summary>
''' For ShowComparison, the old and new values are Booleans, so both TryCasts give Nothing and only
''' the redraw runs.
''' </summary>
Private Shared Sub OnDataChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim chart = TryCast(d, VelocityChart)
        If chart IsNot Nothing Then
            ' Unsubscribe from old data
            Dim oldCollection = TryCast(e.OldValue, INotifyCollectionChanged)
            If oldCollection IsNot Nothing Then
                ' Detaching from the replaced collection stops its later edits from redrawing this
                ' chart. It also stops that collection's event from keeping a reference to the
                ' chart.
                RemoveHandler oldCollection.CollectionChanged, AddressOf chart.OnCollectionChanged
            End If

            ' Subscribe to new data
            Dim newCollection = TryCast(e.NewValue, INotifyCollectionChanged)
            If newCollection IsNot Nothing Then
                AddHandler newCollection.CollectionChanged, AddressOf chart.OnCollectionChanged
            End If

            chart.RedrawChart()
        End If
    End Sub

''' <summary>
''' Any add, remove, replace or reset rebuilds the entire chart; nothing is updated incrementally.
''' </summary>
Private Sub OnCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        RedrawChart()
    End Sub

Private Sub RedrawChart()
        ' Guards against a redraw that arrives before the named canvas field has been set.
        If ChartCanvas Is Nothing Then
            Return
        End If

        ' Every redraw starts from an empty canvas; shapes are never reused between redraws.
        ChartCanvas.Children.Clear()

        ' ActualWidth and ActualHeight stay zero until layout has run, so an early redraw draws
        ' nothing and the SizeChanged handler draws later.
        Dim canvasWidth = ChartCanvas.ActualWidth
        Dim canvasHeight = ChartCanvas.ActualHeight

        If canvasWidth <= 0 OrElse canvasHeight <= 0 Then
            Return
        End If

        ' In canvas coordinates Y grows downward, so the baseline sits at chartMargin + chartH.
        ' For example, a 400 x 300 canvas gives chartW 320 and chartH 220, which puts the plot
        ' between (40,40) and (360,260).
        Dim chartMargin = 40.0
        Dim chartW = canvasWidth - chartMargin * 2
        Dim chartH = canvasHeight - chartMargin * 2
        ' A canvas of 80 or less on a side leaves no plot area, and a bar of negative size throws.
        If chartW <= 0 OrElse chartH <= 0 Then Return

        ' Draw axes
        DrawLine(ChartCanvas, chartMargin, chartMargin + chartH, chartMargin + chartW, chartMargin + chartH, Brushes.Gray, 1) ' X
        DrawLine(ChartCanvas, chartMargin, chartMargin, chartMargin, chartMargin + chartH, Brushes.Gray, 1) ' Y

        ' Comparison mode needs ShowComparison plus both collections non-null, even if they are
        ' empty. If either collection is Nothing, the chart falls back to velocity bars, and those
        ' are drawn only when VelocityData has items.
        If ShowComparison AndAlso CommittedData IsNot Nothing AndAlso CompletedData IsNot Nothing Then
            DrawComparisonBars(chartMargin, chartW, chartH)
        ElseIf VelocityData IsNot Nothing AndAlso VelocityData.Count > 0 Then
            DrawVelocityBars(chartMargin, chartW, chartH)
        End If
    End Sub

''' <summary>
''' Each point gets an equal slot of chartW/n: 60% bar and 40% gap, with the gap split evenly on
''' both sides. With chartW 320 and n 4, the slot is 80, the bar 48 and the gap 32, so bar 1 starts
''' at 40 + 80 + 16 = 136.
''' </summary>
Private Sub DrawVelocityBars(ByVal chartMargin As Double, ByVal chartW As Double, ByVal chartH As Double)
        Dim max = VelocityData.Max(Function(p) p.Y)
        ' When every Y is zero or less, a max of 1 avoids dividing by zero.
        If max <= 0 Then max = 1

        Dim n = VelocityData.Count
        Dim barWidth = (chartW / n) * 0.6
        Dim barGap = (chartW / n) * 0.4
        Dim barBrush As Brush
        Try
            ' FindResource throws when the key is not found, hence the Catch. TryCast gives
            ' Nothing for a resource that is not a Brush, and both cases end in Teal.
            barBrush = TryCast(Me.FindResource("SprintAccent"), Brush)
        Catch
            barBrush = Nothing
        End Try
        If barBrush Is Nothing Then barBrush = Brushes.Teal

        For i = 0 To n - 1
            ' Height is proportional to the largest Y. For example, Y 10 with max 20 and chartH
            ' 220 gives 110, and the top then lands at 40 + 220 - 110 = 150.
            Dim barHeight = (VelocityData(i).Y / max) * chartH
            ' VB's / operator always divides in floating point, so i / n does not truncate even
            ' though both operands are integers.
            Dim barX = chartMargin + (i / n) * chartW + (barGap / 2)
            Dim barY = chartMargin + chartH - barHeight
            Dim bar = New Rectangle() With {
                .Width = barWidth,
                .Height = barHeight,
                .Fill = barBrush
            }
            Canvas.SetLeft(bar, barX)
            Canvas.SetTop(bar, barY)
            ChartCanvas.Children.Add(bar)
        Next

        ' Draw average line
        If AverageLine IsNot Nothing AndAlso AverageLine.Count > 1 Then
            ' At least two points are needed for a segment. Each point's X is read as a slot
            ' index, shifted by half the gap and half the bar width so it lines up with bar
            ' centers. Y uses the same max as the bars.
            For i = 0 To AverageLine.Count - 2
                Dim p1x = chartMargin + (AverageLine(i).X / n) * chartW + (barWidth / 2) + (barGap / 2)
                Dim p1y = chartMargin + chartH - (AverageLine(i).Y / max) * chartH
                Dim p2x = chartMargin + (AverageLine(i + 1).X / n) * chartW + (barWidth / 2) + (barGap / 2)
                Dim p2y = chartMargin + chartH - (AverageLine(i + 1).Y / max) * chartH
                Dim avgLine = DrawLine(ChartCanvas, p1x, p1y, p2x, p2y, Brushes.Orange, 2)
                ' Dash lengths are multiples of the stroke thickness, so with thickness 2 this
                ' gives 8-unit dashes and 8-unit gaps.
                avgLine.StrokeDashArray = New DoubleCollection(New Double() {4, 4})
            Next
        End If
    End Sub

''' <summary>
''' Both series share one scale, the larger of their maxima, so their heights compare directly. Each
''' group is chartW/n wide: 5% pad, 35% committed bar, 5% pad, 35% completed bar, with 20% left
''' over. The shorter series just leaves its slots empty.
''' </summary>
Private Sub DrawComparisonBars(ByVal chartMargin As Double, ByVal chartW As Double, ByVal chartH As Double)
        Dim maxCommitted = If(CommittedData.Count > 0, CommittedData.Max(Function(p) p.Y), 0)
        Dim maxCompleted = If(CompletedData.Count > 0, CompletedData.Max(Function(p) p.Y), 0)
        Dim max = Math.Max(maxCommitted, maxCompleted)
        If max <= 0 Then max = 1

        Dim n = Math.Max(CommittedData.Count, CompletedData.Count)
        ' Both collections empty leaves only the axes.
        If n = 0 Then Return

        Dim groupWidth = chartW / n
        Dim barWidth = groupWidth * 0.35

        ' Draw committed bars (SlateBlue)
        For i = 0 To n - 1
            If i < CommittedData.Count Then
                Dim committedHeight = (CommittedData(i).Y / max) * chartH
                ' With chartW 320 and n 2, groupWidth is 160 and barWidth 56, so group 1's
                ' committed bar starts at 40 + 160 + 8 = 208.
                Dim committedX = chartMargin + i * groupWidth + (groupWidth * 0.05)
                Dim committedBar = New Rectangle() With {
                    .Width = barWidth,
                    .Height = committedHeight,
                    .Fill = Brushes.SlateBlue
                }
                Canvas.SetLeft(committedBar, committedX)
                Canvas.SetTop(committedBar, chartMargin + chartH - committedHeight)
                ChartCanvas.Children.Add(committedBar)
            End If

            ' Draw completed bars (accent brush, Teal as fallback)
            If i < CompletedData.Count Then
                Dim completedHeight = (CompletedData(i).Y / max) * chartH
                ' Continuing that example, the completed bar starts one bar width and another 5%
                ' pad later: 208 + 56 + 8 = 272.
                Dim completedX = chartMargin + i * groupWidth + (groupWidth * 0.05) + barWidth + (groupWidth * 0.05)
                Dim completedBrush As Brush
                Try
                    ' The brush is looked up again for each bar, with the same Teal fallback as
                    ' the velocity view.
                    completedBrush = TryCast(Me.FindResource("SprintAccent"), Brush)
                Catch
                    completedBrush = Nothing
                End Try
                If completedBrush Is Nothing Then completedBrush = Brushes.Teal
                Dim completedBar = New Rectangle() With {
                    .Width = barWidth,
                    .Height = completedHeight,
                    .Fill = completedBrush
                }
                Canvas.SetLeft(completedBar, completedX)
                Canvas.SetTop(completedBar, chartMargin + chartH - completedHeight)
                ChartCanvas.Children.Add(completedBar)
            End If
        Next
    End Sub

''' <summary>
''' Adds the line to the canvas and returns it, so callers can style it further, as the average line
''' does with dashes.
''' </summary>
Private Function DrawLine(ByVal targetCanvas As Canvas, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal stroke As Brush, ByVal thickness As Double) As Line
        Dim newLine = New Line() With {
            .X1 = x1,
            .Y1 = y1,
            .X2 = x2,
            .Y2 = y2,
            .Stroke = stroke,
            .StrokeThickness = thickness
        }
        targetCanvas.Children.Add(newLine)
        Return newLine
    End Function

''' <summary>
''' Every coordinate comes from the canvas's actual size, so without this the chart would keep the
''' size it had when last drawn.
''' </summary>
Private Sub VelocityChart_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        RedrawChart()
    End Sub

End Class

End Namespace
