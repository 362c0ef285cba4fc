Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters

    ''' <summary>
    ''' Converts an enum value to a boolean based on a command parameter.
    ''' Used for RadioButton binding to enum properties.
    ''' When the target type is System.Windows.Visibility:
    ''' Match -> Visibility.Visible
    ''' No match -> Visibility.Collapsed
    ''' </summary>
Public Class EnumToBoolConverter
        Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Matches by name text ignoring case, so parameter "done" matches Done; Nothing on either
        ' side never matches.
        Dim isMatch As Boolean = (value IsNot Nothing AndAlso parameter IsNot Nothing AndAlso
                                  String.Equals(value.ToString(), parameter.ToString(), StringComparison.OrdinalIgnoreCase))

        If targetType Is GetType(Visibility) Then
            Return If(isMatch, Visibility.Visible, Visibility.Collapsed)
        End If

        Return isMatch
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only True writes back; an unchecked button returns DoNothing so it cannot overwrite the
        ' value the checked one set.
        If TypeOf value Is Boolean AndAlso CBool(value) AndAlso parameter IsNot Nothing Then
            If targetType.IsEnum Then
                ' Like Convert, the name is matched ignoring case; Enum.Parse throws when the
                ' parameter names no member.
                Return [Enum].Parse(targetType, parameter.ToString(), True)
            End If

            Dim enumName = parameter.ToString()

            ' Handle nullable enums
            Dim underlyingType = Nullable.GetUnderlyingType(targetType)
            If underlyingType IsNot Nothing AndAlso underlyingType.IsEnum Then
                Return [Enum].Parse(underlyingType, enumName, True)
            End If

            If TypeOf parameter Is [Enum] Then Return parameter
        End If

        Return Binding.DoNothing
    End Function
End Class

End Namespace
