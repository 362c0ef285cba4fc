' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.Services), which cannot be had here.
Imports System.Globalization

Namespace Services

    ''' <summary>
    ''' Builds CSV lines (RFC 4180).
    ''' </summary>
    Public NotInheritable Class CsvReport

        Private Sub New()
        End Sub

        ''' <summary>
        ''' One CSV line without its line break: Nothing is an empty field, numbers and dates use
        ''' the invariant culture, enums their names; a field holding a comma, a quote or a line
        ''' break is quoted, with its quotes doubled.
        ''' </summary>
        Public Shared Function Row(ParamArray values() As Object) As String
            Return String.Join(",", values.Select(Function(value) Field(value)))
        End Function

        Private Shared Function Field(value As Object) As String
            Dim text As String
            If value Is Nothing Then
                text = String.Empty
            ElseIf TypeOf value Is IFormattable Then
                text = DirectCast(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Else
                text = value.ToString()
            End If
            If text.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                Return """" & text.Replace("""", """""") & """"
            End If
            Return text
        End Function

    End Class

End Namespace
