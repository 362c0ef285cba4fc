' Picks a display brush for a sprint item status, one fixed color for each known status. It is
' one-way, and every unrecognised input falls back to gray.
Imports System.Windows.Data
Imports System.Windows.Media
Imports Phantom_Sprint.Models.Enums

Namespace Converters
Public Class SprintItemStatusToColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' A null or any value that is not a SprintItemStatus returns the shared gray brush before
        ' any cast is tried.
        If Not TypeOf value Is SprintItemStatus Then Return Brushes.Gray

        Dim status As SprintItemStatus = CType(value, SprintItemStatus)
        Select Case status
            ' Each call parses a hex string through ColorConverter and wraps the result in a new
            ' SolidColorBrush, so bindings do not share these brushes the way they share the gray
            ' one.
            Case SprintItemStatus.Backlog : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#6C7086"), Color))
            Case SprintItemStatus.Ready : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#89DCEB"), Color))
            Case SprintItemStatus.ToDo : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#89B4FA"), Color))
            Case SprintItemStatus.InProgress : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#94E2D5"), Color))
            Case SprintItemStatus.InReview : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#F9E2AF"), Color))
            Case SprintItemStatus.Testing : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#CBA6F7"), Color))
            Case SprintItemStatus.Done : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#A6E3A1"), Color))
            Case SprintItemStatus.Blocked : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#F38BA8"), Color))
            ' Status values that have no case above, such as a number cast to the enum, get the
            ' same gray as wrong-typed input.
            Case Else : Return Brushes.Gray
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' One-way only, because the source status is never updated from a color.
        Return Binding.DoNothing
    End Function
End Class
End Namespace
