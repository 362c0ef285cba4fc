' Formats DateTime values as text and parses edited text back to a DateTime.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Converts DateTime? to string for WPF DatePicker SelectedDateFormat="Short".
    ''' </summary>
Public Class DateToStringConverter
        Implements IValueConverter

''' <summary>
''' The default pattern, which XAML can replace by setting Format. A string ConverterParameter
''' overrides it for a single binding.
''' </summary>
Public Property Format As String = "MM/dd/yyyy"

Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A parameter that is not a string is ignored, and the Format property is used instead.
        Dim formatString = TryCast(parameter, String)
        If formatString Is Nothing Then formatString = Me.Format

        If TypeOf value Is DateTime Then
            Dim dt = CType(value, DateTime)
            ' DateTime.MinValue counts as no date and shows as empty text.
            If dt = DateTime.MinValue Then Return String.Empty
            Return dt.ToString(formatString, culture)
        End If

        If TypeOf value Is Nullable(Of DateTime) Then
            Dim dtn = CType(value, Nullable(Of DateTime))
            If Not dtn.HasValue OrElse dtn.Value = DateTime.MinValue Then Return String.Empty
            Return dtn.Value.ToString(formatString, culture)
        End If

        ' Nothing and any other type also show as empty text.
        Return String.Empty
    End Function

#Region "ConvertBack"
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim text = TryCast(value, String)
        ' Blank text returns Nothing, which clears a nullable DateTime source.
        If String.IsNullOrWhiteSpace(text) Then Return Nothing

        Dim result As DateTime
        ' Parsing uses the binding's culture but no fixed pattern, so Format plays no part on the
        ' way back. When parsing fails, DoNothing leaves the source unchanged.
        If DateTime.TryParse(text, culture, DateTimeStyles.None, result) Then
            Return result
        End If

        Return Binding.DoNothing
    End Function
#End Region
End Class

End Namespace
