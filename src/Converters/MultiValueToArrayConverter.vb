Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Joins the values of a MultiBinding into one Object array, in binding order.
    ''' Used as a CommandParameter, e.g. {item, targetColumn.MappedStatus} for the board's move.
    ''' </summary>
Public Class MultiValueToArrayConverter
        Implements IMultiValueConverter

    Public Function Convert(values As Object(), targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' A copy is returned, because the binding engine may reuse the array it passes in.
        Return values.Clone()
    End Function

    ''' <summary>
    ''' One-way only; the sources are never updated.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes As Type(), parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

End Namespace
