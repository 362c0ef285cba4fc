' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.Helpers), which cannot be had here.
Imports System.Collections
Imports System.Reflection

Namespace Helpers

    ''' <summary>
    ''' Repairs an object graph read from a file.
    ''' </summary>
    Public NotInheritable Class ProjectFileValidation

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Fills every writable string property left null with an empty string and every writable
        ''' collection or child object left null with a new empty one, through the whole graph and
        ''' the items of its collections.
        ''' </summary>
        Public Shared Sub Normalize(project As Object)
            Normalize(project, New HashSet(Of Object)(ReferenceEqualityComparer.Instance))
        End Sub

        Private Shared Sub Normalize(target As Object, visited As HashSet(Of Object))
            If target Is Nothing OrElse TypeOf target Is String OrElse target.GetType().IsValueType OrElse Not visited.Add(target) Then Return
            If TypeOf target Is IEnumerable Then
                For Each item In DirectCast(target, IEnumerable)
                    Normalize(item, visited)
                Next
                Return
            End If
            For Each prop In target.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If Not prop.CanRead OrElse prop.GetIndexParameters().Length > 0 OrElse prop.PropertyType.IsValueType Then Continue For
                Dim value = prop.GetValue(target)
                If value Is Nothing AndAlso prop.CanWrite AndAlso prop.SetMethod.IsPublic Then
                    If prop.PropertyType Is GetType(String) Then
                        value = String.Empty
                    ElseIf Not prop.PropertyType.IsAbstract AndAlso prop.PropertyType.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                        value = Activator.CreateInstance(prop.PropertyType)
                    End If
                    If value IsNot Nothing Then prop.SetValue(target, value)
                End If
                Normalize(value, visited)
            Next
        End Sub

    End Class

End Namespace
