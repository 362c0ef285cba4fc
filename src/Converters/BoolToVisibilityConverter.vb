' Shows an element only for a real Boolean True, and collapses it in every other case.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Converts a Boolean to a System.Windows.Visibility enum value.
    ''' True -> Visible
    ''' False -> Collapsed
    ''' </summary>
Public Class BoolToVisibilityConverter
        Implements IValueConverter

    ''' <summary>
    ''' Nothing, or a boxed non-Boolean such as the string "True", gives Collapsed.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Boolean AndAlso CBool(value) Then
            Return Visibility.Visible
        End If

        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only Visible maps back to True; Hidden and Collapsed both give False.
        Return TypeOf value Is Visibility AndAlso DirectCast(value, Visibility) = Visibility.Visible
    End Function
End Class

End Namespace
