' Maps an EpicStatus value to a solid brush, with a separate hex color for each status, and works
' in one direction only.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters

    ''' <summary>
    ''' Converts the EpicStatus enum to a brush color.
    ''' </summary>
Public Class EpicStatusToColorConverter
        Implements IValueConverter

    ''' <summary>
    ''' Anything that is not an EpicStatus, including Nothing, gets the shared Brushes.Gray. A new
    ''' brush is built for each matched status.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not (TypeOf value Is Models.Enums.EpicStatus) Then
            Return Brushes.Gray
        End If

        Select Case DirectCast(value, Models.Enums.EpicStatus)
            Case Models.Enums.EpicStatus.Proposed : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#6C7086"), System.Windows.Media.Color))
            Case Models.Enums.EpicStatus.InProgress : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#89B4FA"), System.Windows.Media.Color))
            Case Models.Enums.EpicStatus.Done : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#A6E3A1"), System.Windows.Media.Color))
            Case Models.Enums.EpicStatus.Cancelled : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#585B70"), System.Windows.Media.Color))
            Case Else : Return Brushes.Gray
        End Select
    End Function

    ''' <summary>
    ''' One-way: the binding source is never written back.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

End Namespace
