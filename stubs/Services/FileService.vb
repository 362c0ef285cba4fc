' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.Services), which cannot be had here.
' The planner's own file format is not available, so a Phantom Planner file is read here as plain
' JSON of the Project model (see the README).
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Phantom_Planner.Models

Namespace Services

    ''' <summary>
    ''' Reads Phantom Planner project files.
    ''' </summary>
    Public Class FileService

        Private Shared ReadOnly Options As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

        Shared Sub New()
            ' Enums may be written by name or by number.
            Options.Converters.Add(New JsonStringEnumConverter())
        End Sub

        ''' <summary>
        ''' Loads the project in the file; collections the file leaves out are empty, never
        ''' Nothing. Throws when the file is missing or is not a project.
        ''' </summary>
        Public Function LoadFromFile(filePath As String) As Project
            Dim project = JsonSerializer.Deserialize(Of Project)(File.ReadAllText(filePath), Options)
            If project Is Nothing Then Throw New InvalidDataException("The file holds no Phantom Planner project.")
            project.Tasks = If(project.Tasks, New List(Of TaskItem))
            project.People = If(project.People, New List(Of Person))
            project.Phases = If(project.Phases, New List(Of Phase))
            project.Tags = If(project.Tags, New List(Of String))
            For Each task In project.Tasks
                task.AssigneeIds = If(task.AssigneeIds, New List(Of Guid))
                task.Tags = If(task.Tags, New List(Of String))
                task.SubTasks = If(task.SubTasks, New List(Of SubTask))
            Next
            For Each person In project.People
                person.Tags = If(person.Tags, New List(Of String))
            Next
            Return project
        End Function

    End Class

End Namespace
