' Maps a BacklogItemType value to a solid brush for XAML bindings, and works in one direction
' only. Anything that is not that enum, including Nothing, gets gray, as does any enum value
' without a case.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters

    ''' <summary>
    ''' Converts the BacklogItemType enum to a brush color.
    ''' </summary>
Public Class BacklogItemTypeToColorConverter
        Implements IValueConverter

    ''' <summary>
    ''' Each call builds a new brush from a hex string parsed by ColorConverter. The fallback paths
    ''' return the shared Brushes.Gray instead.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not (TypeOf value Is Models.Enums.BacklogItemType) Then
            Return Brushes.Gray
        End If

        Select Case DirectCast(value, Models.Enums.BacklogItemType)
            Case Models.Enums.BacklogItemType.UserStory : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#CBA6F7"), System.Windows.Media.Color)) ' Purple
            Case Models.Enums.BacklogItemType.Task : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#A6E3A1"), System.Windows.Media.Color)) ' Green
            Case Models.Enums.BacklogItemType.Bug : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#F38BA8"), System.Windows.Media.Color)) ' Red
            Case Models.Enums.BacklogItemType.TechnicalDebt : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FAB387"), System.Windows.Media.Color)) ' Peach
            Case Models.Enums.BacklogItemType.Spike : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#89B4FA"), System.Windows.Media.Color)) ' Blue
            Case Models.Enums.BacklogItemType.Chore : Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#6C7086"), System.Windows.Media.Color)) ' Gray
            Case Else : Return Brushes.Gray
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Returning Binding.DoNothing means a two-way binding never writes a value back to its
        ' source.
        Return Binding.DoNothing
    End Function
End Class

End Namespace
