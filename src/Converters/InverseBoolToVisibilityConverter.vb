' Hides an element for True, and also for a positive Integer, so a count can hide a placeholder
' once items exist.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Converts a Boolean to a System.Windows.Visibility enum value (inverted).
    ''' True -> Collapsed
    ''' False -> Visible
    ''' </summary>
Public Class InverseBoolToVisibilityConverter
        Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Boolean Then
            Return If(CBool(value), Visibility.Collapsed, Visibility.Visible)
        ElseIf TypeOf value Is Integer Then
            ' For example, 3 gives Collapsed, while 0 or any negative count gives Visible.
            Return If(CInt(value) > 0, Visibility.Collapsed, Visibility.Visible)
        End If

        ' Nothing and other types fall back to Visible, the opposite of
        ' BoolToVisibilityConverter's default.
        Return Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only Collapsed maps back to True; Visible and Hidden give False, and an Integer is never
        ' returned.
        Return TypeOf value Is Visibility AndAlso DirectCast(value, Visibility) = Visibility.Collapsed
    End Function
End Class

End Namespace
