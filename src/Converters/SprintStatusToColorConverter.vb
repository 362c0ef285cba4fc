Imports System.Windows.Data
Imports System.Windows.Media
Imports Phantom_Sprint.Models.Enums

Namespace Converters
''' <summary>
''' Maps a SprintStatus value to a brush for WPF bindings, with one fixed hex color per listed
''' status and gray otherwise. It converts one way only, since the reverse direction leaves the
''' source untouched.
''' </summary>
Public Class SprintStatusToColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Null and non-status values get gray.
        If Not TypeOf value Is SprintStatus Then Return Brushes.Gray

        ' The cast cannot fail here because the TypeOf check above already returned for anything
        ' that is not a SprintStatus.
        Dim status As SprintStatus = CType(value, SprintStatus)
        Select Case status
            Case SprintStatus.Planning
                ' Each call parses the hex string and builds a new SolidColorBrush, so bindings
                ' never share a brush instance from these cases.
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#89B4FA"), Color))
            Case SprintStatus.Active
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#94E2D5"), Color))
            Case SprintStatus.Review
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#F9E2AF"), Color))
            Case SprintStatus.Completed
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#A6E3A1"), Color))
            Case SprintStatus.Cancelled
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#6C7086"), Color))
            Case Else
                ' Statuses added later stay gray until listed above.
                Return Brushes.Gray
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Binding.DoNothing tells WPF to skip the update, so target edits never write a status
        ' back.
        Return Binding.DoNothing
    End Function
End Class
End Namespace
