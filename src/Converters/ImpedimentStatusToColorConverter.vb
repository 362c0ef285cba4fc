' Maps an ImpedimentStatus value to a solid brush, giving each of the four statuses its own color,
' and works in one direction only.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters

    ''' <summary>
    ''' Converts the ImpedimentStatus enum to a brush color.
    ''' </summary>
Public Class ImpedimentStatusToColorConverter
        Implements IValueConverter

    ''' <summary>
    ''' A value that is not an ImpedimentStatus, including Nothing, and any status without a case
    ''' all return Brushes.Gray. A matched status gets a new brush on each call.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not (TypeOf value Is Models.Enums.ImpedimentStatus) Then
            Return Brushes.Gray
        End If

        Select Case DirectCast(value, Models.Enums.ImpedimentStatus)
            Case Models.Enums.ImpedimentStatus.Open : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#F38BA8"), System.Windows.Media.Color)) ' Red
            Case Models.Enums.ImpedimentStatus.InProgress : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#F9E2AF"), System.Windows.Media.Color)) ' Yellow
            Case Models.Enums.ImpedimentStatus.Resolved : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#A6E3A1"), System.Windows.Media.Color)) ' Green
            Case Models.Enums.ImpedimentStatus.Escalated : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FAB387"), System.Windows.Media.Color)) ' Orange
            Case Else : Return Brushes.Gray
        End Select
    End Function

    ''' <summary>
    ''' Returning DoNothing keeps two-way bindings from ever updating the source.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

End Namespace
