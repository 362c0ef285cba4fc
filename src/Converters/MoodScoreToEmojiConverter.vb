' Turns a mood score bound from the view into an emoji for display, and only works one way. A
' score of 1 to 5 picks a face, and anything else, including null, shows the neutral face.
Imports System.Windows.Data

Namespace Converters
Public Class MoodScoreToEmojiConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return "😐"

        ' A score of 2, a null value and any score outside 1 to 5 (for example 0 or 7) all give
        ' the same neutral face.
        Select Case CInt(value)
            Case 1 : Return "😟"
            Case 2 : Return "😐"
            Case 3 : Return "🙂"
            Case 4 : Return "😊"
            Case 5 : Return "🤩"
            Case Else : Return "😐"
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Edits in the view never flow back to the source, because the binding is told to leave it
        ' unchanged.
        Return Binding.DoNothing
    End Function
End Class
End Namespace
