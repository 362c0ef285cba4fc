' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.Helpers), which cannot be had here.
Imports System.IO

Namespace Helpers

    ''' <summary>
    ''' Writes a file so that it is either fully replaced or left as it was.
    ''' </summary>
    Public NotInheritable Class AtomicFile

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Writes the text to a temporary file beside the target, then moves it over the target.
        ''' Throws on failure, after removing the temporary file.
        ''' </summary>
        Public Shared Sub WriteAllText(path As String, contents As String)
            Dim tempPath = path & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Try
                File.WriteAllText(tempPath, contents)
                File.Move(tempPath, path, True)
            Catch
                If File.Exists(tempPath) Then File.Delete(tempPath)
                Throw
            End Try
        End Sub

    End Class

End Namespace
