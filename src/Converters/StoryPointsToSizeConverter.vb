' Shows story points either as plain text or, when the binding parameter asks for it, as a T-shirt
' size label.
Imports System.Windows.Data

Namespace Converters
Public Class StoryPointsToSizeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return ""

        ' The size mapping applies only when the ConverterParameter text equals "TShirt" in any
        ' letter case. Without it, every value falls through to plain text.
        If parameter IsNot Nothing AndAlso parameter.ToString().Equals("TShirt", StringComparison.OrdinalIgnoreCase) Then
            ' Only 1, 2, 3, 5 and 8 have their own label. Every other value, such as 0, 4 or 13,
            ' becomes "XXL".
            Select Case CInt(value)
                Case 1 : Return "XS"
                Case 2 : Return "S"
                Case 3 : Return "M"
                Case 5 : Return "L"
                Case 8 : Return "XL"
                Case Else : Return "XXL"
            End Select
        End If

        ' Without the parameter the value is shown as is, so 5 becomes "5".
        Return value.ToString()
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
End Namespace
