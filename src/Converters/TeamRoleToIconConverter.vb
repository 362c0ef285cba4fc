' Maps a team role to an emoji icon for display, one-way. A generic person icon covers the Other
' role, unknown values and any input that is not a TeamRole.
Imports System.Windows.Data
Imports Phantom_Sprint.Models.Enums

Namespace Converters
Public Class TeamRoleToIconConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' A null or a value of the wrong type gets the generic person icon without a cast.
        If Not TypeOf value Is TeamRole Then Return "👤"
        Dim role As TeamRole = CType(value, TeamRole)
        Select Case role
            Case TeamRole.Developer : Return "💻"
            Case TeamRole.Tester : Return "🧪"
            Case TeamRole.Designer : Return "🎨"
            Case TeamRole.ScrumMaster : Return "🏃"
            Case TeamRole.ProductOwner : Return "📋"
            Case TeamRole.DevOps : Return "⚙"
            ' Other shares the generic icon with the fallback, so only the listed roles get their
            ' own icon.
            Case TeamRole.Other : Return "👤"
            Case Else : Return "👤"
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' One-way only, because icons are never converted back to roles.
        Return Binding.DoNothing
    End Function
End Class
End Namespace
