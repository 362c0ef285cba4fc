' Shows a bound rollover count only when it is above zero, and otherwise collapses the element. It
' reads both integers and numeric strings.
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Public Class RolloverCountToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Visibility.Collapsed
        ' An Integer is used directly and a String is parsed. Any other type, or text that does
        ' not parse, counts as 0, so "3" gives Visible while "abc" or "-2" gives Collapsed.
        Dim count As Integer = If(TypeOf value Is Integer, CInt(value),
                                   If(TypeOf value Is String AndAlso Integer.TryParse(CStr(value), count), count, 0))
        Return If(count > 0, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
End Namespace
