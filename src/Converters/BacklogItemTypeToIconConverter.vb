' Maps a BacklogItemType value to a single emoji string for display, and works in one direction
' only.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Converts the BacklogItemType enum to an Emoji icon.
    ''' </summary>
Public Class BacklogItemTypeToIconConverter
        Implements IValueConverter

    ''' <summary>
    ''' Nothing, values of other types and enum values without a case all get the same clipboard
    ''' emoji.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not (TypeOf value Is Models.Enums.BacklogItemType) Then
            Return "📋" ' Default
        End If

        Select Case DirectCast(value, Models.Enums.BacklogItemType)
            Case Models.Enums.BacklogItemType.UserStory : Return "🔖"
            Case Models.Enums.BacklogItemType.Task : Return "🔧"
            Case Models.Enums.BacklogItemType.Bug : Return "🐛"
            Case Models.Enums.BacklogItemType.TechnicalDebt : Return "🔩"
            Case Models.Enums.BacklogItemType.Spike : Return "🔬"
            Case Models.Enums.BacklogItemType.Chore : Return "📎"
            Case Else : Return "📋"
        End Select
    End Function

    ''' <summary>
    ''' Binding.DoNothing leaves the source untouched, so the icon can never be edited back.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class

End Namespace
