' Supplies the list of allowed estimate values for each point scale. Each call returns a new list,
' so a caller can change it without affecting later calls or the custom values passed in.
Imports Phantom_Sprint.Models.Enums

Namespace Helpers
Public Class PointScaleHelper

    ''' <summary>
    ''' Get allowed estimation values for a given scale
    ''' </summary>
    Public Shared Function GetScaleValues(scale As PointScale, Optional customValues As List(Of Integer) = Nothing) As List(Of Integer)
        Select Case scale
            Case PointScale.Fibonacci
                Return New List(Of Integer) From {0, 1, 2, 3, 5, 8, 13, 21, 34}

            Case PointScale.Linear
                ' Linear gives 1 through 10, because Range takes a start of 1 and a count of 10.
                Return Enumerable.Range(1, 10).ToList()

            Case PointScale.TShirt
                Return New List(Of Integer) From {1, 2, 3, 5, 8, 13}

            Case PointScale.Powers
                Return New List(Of Integer) From {1, 2, 4, 8, 16, 32}

            Case PointScale.Custom
                If customValues IsNot Nothing AndAlso customValues.Count > 0 Then
                    ' The custom values are copied, so later changes to the caller's list do not
                    ' change this result.
                    Return New List(Of Integer)(customValues)
                End If
                ' A custom scale with no values, or a null list, falls back to the same values the
                ' TShirt scale uses.
                Return New List(Of Integer) From {1, 2, 3, 5, 8, 13}

            Case Else
                ' Any scale value without a case above gets the Fibonacci list.
                Return New List(Of Integer) From {0, 1, 2, 3, 5, 8, 13, 21, 34}
        End Select
    End Function

End Class
End Namespace
