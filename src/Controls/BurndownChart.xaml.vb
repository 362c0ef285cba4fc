' Draws a burndown chart on a canvas from three bindable point collections: an ideal line, an
' actual line and a projection line. Replacing any series moves the collection-change handler from
' the old collection to the new one. Replacing a series, editing it in place or resizing the
' control all lead to a full redraw. Each redraw clears the canvas and scales every series to one
' range taken from the ideal and actual points. It then draws two axes and strokes each series as
' segments joining consecutive points.
Imports Phantom_Sprint.ViewModels
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Controls
''' <summary>
''' Code-behind for the BurndownChart UserControl.
''' Draws ideal, actual, and projection series lines on a Canvas.
''' </summary>
Partial Public Class BurndownChart
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' All three series properties share OnSeriesChanged as their change callback and start as
    ''' Nothing.
    ''' </summary>
    Public Shared ReadOnly IdealSeriesProperty As DependencyProperty =
        DependencyProperty.Register("IdealSeries", GetType(ObservableCollection(Of ChartPoint)), GetType(BurndownChart),
                                    New PropertyMetadata(Nothing, AddressOf OnSeriesChanged))

    Public Shared ReadOnly ActualSeriesProperty As DependencyProperty =
        DependencyProperty.Register("ActualSeries", GetType(ObservableCollection(Of ChartPoint)), GetType(BurndownChart),
                                    New PropertyMetadata(Nothing, AddressOf OnSeriesChanged))

    Public Shared ReadOnly ProjectionSeriesProperty As DependencyProperty =
        DependencyProperty.Register("ProjectionSeries", GetType(ObservableCollection(Of ChartPoint)), GetType(BurndownChart),
                                    New PropertyMetadata(Nothing, AddressOf OnSeriesChanged))

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property IdealSeries As ObservableCollection(Of ChartPoint)
        Get
            Return CType(GetValue(IdealSeriesProperty), ObservableCollection(Of ChartPoint))
        End Get
        Set(value As ObservableCollection(Of ChartPoint))
            SetValue(IdealSeriesProperty, value)
        End Set
    End Property

    Public Property ActualSeries As ObservableCollection(Of ChartPoint)
        Get
            Return CType(GetValue(ActualSeriesProperty), ObservableCollection(Of ChartPoint))
        End Get
        Set(value As ObservableCollection(Of ChartPoint))
            SetValue(ActualSeriesProperty, value)
        End Set
    End Property

    Public Property ProjectionSeries As ObservableCollection(Of ChartPoint)
        Get
            Return CType(GetValue(ProjectionSeriesProperty), ObservableCollection(Of ChartPoint))
        End Get
        Set(value As ObservableCollection(Of ChartPoint))
            SetValue(ProjectionSeriesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Unsubscribing the old collection stops a discarded collection from still triggering redraws.
    ''' Subscribing the new one makes adds, removes and edits redraw the chart. Because one handler
    ''' serves all three series, a change to any of them redraws everything.
    ''' </summary>
    Private Shared Sub OnSeriesChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim chart As BurndownChart = TryCast(d, BurndownChart)
        If chart Is Nothing Then Return

        Dim oldCollection As INotifyCollectionChanged = TryCast(e.OldValue, INotifyCollectionChanged)
        If oldCollection IsNot Nothing Then
            RemoveHandler oldCollection.CollectionChanged, AddressOf chart.Series_CollectionChanged
        End If

        Dim newCollection As INotifyCollectionChanged = TryCast(e.NewValue, INotifyCollectionChanged)
        If newCollection IsNot Nothing Then
            AddHandler newCollection.CollectionChanged, AddressOf chart.Series_CollectionChanged
        End If

        chart.RedrawChart()
    End Sub

    Private Sub Series_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        RedrawChart()
    End Sub

    ''' <summary>
    ''' Rebuilds every visual from scratch on each call; nothing drawn earlier is kept.
    ''' </summary>
    Private Sub RedrawChart()
        If ChartCanvas Is Nothing Then Return

        ChartCanvas.Children.Clear()

        Dim canvasWidth As Double = ChartCanvas.ActualWidth
        Dim canvasHeight As Double = ChartCanvas.ActualHeight

        ' Before the first layout pass ActualWidth and ActualHeight are 0, so nothing is drawn
        ' until SizeChanged calls this again.
        If canvasWidth <= 0 OrElse canvasHeight <= 0 Then Return

        ' Leaves a 40-unit margin on every side, so a 400 by 300 canvas gives a 320 by 220 plot
        ' area.
        Dim margin As Double = 40
        Dim chartWidth As Double = canvasWidth - margin * 2
        Dim chartHeight As Double = canvasHeight - margin * 2

        ' Determine data range
        Dim maxX As Integer = 1
        ' Both maxima start at 1, so the divisions in DrawSeries never divide by zero. Projection
        ' points are scaled against this range but do not widen it.
        Dim maxY As Double = 1

        If IdealSeries IsNot Nothing AndAlso IdealSeries.Count > 0 Then
            maxX = System.Math.Max(maxX, IdealSeries.Max(Function(p) p.X))
            maxY = System.Math.Max(maxY, IdealSeries.Max(Function(p) p.Y))
        End If

        If ActualSeries IsNot Nothing AndAlso ActualSeries.Count > 0 Then
            maxX = System.Math.Max(maxX, ActualSeries.Max(Function(p) p.X))
            maxY = System.Math.Max(maxY, ActualSeries.Max(Function(p) p.Y))
        End If

        ' Draw axes
        DrawLine(ChartCanvas, margin, margin + chartHeight, margin + chartWidth, margin + chartHeight, Brushes.Gray, 1)
        ' Canvas Y grows downward, so the bottom axis sits at margin + chartHeight and the left
        ' axis runs from margin down to it.
        DrawLine(ChartCanvas, margin, margin, margin, margin + chartHeight, Brushes.Gray, 1)

        ' Draw ideal series (dashed gray)
        If IdealSeries IsNot Nothing AndAlso IdealSeries.Count > 1 Then
            ' A series needs at least two points to form one segment. The ideal line is dashed 4
            ' on, 4 off.
            DrawSeries(ChartCanvas, IdealSeries, margin, chartWidth, chartHeight, maxX, maxY,
                       Brushes.Gray, 1, New Double() {4, 4})
        End If

        ' Draw actual series (solid)
        If ActualSeries IsNot Nothing AndAlso ActualSeries.Count > 1 Then
            ' FindResource throws when the key cannot be found, so the failure is caught and
            ' CornflowerBlue is used instead.
            Dim actualBrush As Brush = Nothing
            Try
                actualBrush = TryCast(FindResource("SprintAccent"), Brush)
            Catch
            End Try
            If actualBrush Is Nothing Then actualBrush = Brushes.CornflowerBlue
            DrawSeries(ChartCanvas, ActualSeries, margin, chartWidth, chartHeight, maxX, maxY,
                       actualBrush, 2, Nothing)
        End If

        ' Draw projection series (dashed orange)
        If ProjectionSeries IsNot Nothing AndAlso ProjectionSeries.Count > 1 Then
            DrawSeries(ChartCanvas, ProjectionSeries, margin, chartWidth, chartHeight, maxX, maxY,
                       Brushes.Orange, 1, New Double() {2, 2})
        End If
    End Sub

    ''' <summary>
    ''' X scales linearly from 0..maxX onto the plot width, and Y is flipped because canvas Y grows
    ''' downward. Take margin 40, chartW 320, chartH 220, maxX 10 and maxY 50. The point (5, 25)
    ''' then maps to x = 40 + 0.5 * 320 = 200 and y = 40 + 220 - 0.5 * 220 = 150.
    ''' </summary>
    Private Sub DrawSeries(canvas As Canvas, series As ObservableCollection(Of ChartPoint),
                           margin As Double, chartW As Double, chartH As Double,
                           maxX As Integer, maxY As Double,
                           stroke As Brush, thickness As Double, dashArray As Double())
        ' Stops at Count - 2 because each step also reads point i + 1.
        For i As Integer = 0 To series.Count - 2
            Dim x1 As Double = margin + CDbl(series(i).X) / CDbl(maxX) * chartW
            Dim y1 As Double = margin + chartH - (series(i).Y / maxY * chartH)
            Dim x2 As Double = margin + CDbl(series(i + 1).X) / CDbl(maxX) * chartW
            Dim y2 As Double = margin + chartH - (series(i + 1).Y / maxY * chartH)

            Dim line = DrawLine(canvas, x1, y1, x2, y2, stroke, thickness)
            ' Nothing gives a solid line. Otherwise the values alternate dash and gap lengths,
            ' measured in multiples of the stroke thickness.
            If dashArray IsNot Nothing Then
                line.StrokeDashArray = New DoubleCollection(dashArray)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the added line so callers such as DrawSeries can style it further.
    ''' </summary>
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
    ''' Layout raises this for the first size as well as for later resizes, which draws data that
    ''' was set before layout.
    ''' </summary>
    Private Sub BurndownChart_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        RedrawChart()
    End Sub
End Class
End Namespace
