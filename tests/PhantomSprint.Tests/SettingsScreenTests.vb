Imports System.IO
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.ViewModels
Imports Xunit

Public Class SettingsScreenTests

    ''' <summary>
    ''' The screen edits its own copies; the project changes only on Save.
    ''' </summary>
    <Fact>
    Public Sub EditedSettingsAreSavedIntoTheProjectAndMarkedUnsaved()
        Dim project As New SprintProject With {.Name = "Before"}
        project.BoardColumns.Add(New BoardColumn With {.Name = "To Do", .MappedStatus = SprintItemStatus.ToDo})
        project.DefinitionOfDone.Add("Tested")
        Dim service = NewProjectService(project)
        Dim path = TempPath(".sprint")
        Try
            service.SaveProjectAs(path)
            Dim settings As New SprintProjectSettingsViewModel(service)
            Assert.Equal(("Before", "Tested"), (settings.ProjectName, Assert.Single(settings.DefinitionOfDone)))

            settings.ProjectName = "After"
            settings.AddColumnCommand.Execute(Nothing)
            settings.BoardColumns(1).Name = "Review"
            settings.AddDodItemCommand.Execute(Nothing)
            settings.DefinitionOfDone(1) = "Reviewed"
            Assert.Equal(("Before", 1, 1), (project.Name, project.BoardColumns.Count, project.DefinitionOfDone.Count))
            Assert.False(service.HasUnsavedChanges)

            settings.SaveCommand.Execute(Nothing)

            Assert.Equal("After", project.Name)
            Assert.Equal({("To Do", 0), ("Review", 1)}, project.BoardColumns.Select(Function(column) (column.Name, column.SortOrder)))
            Assert.Equal({"Tested", "Reviewed"}, project.DefinitionOfDone)
            Assert.True(service.HasUnsavedChanges)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ProjectWithoutSettingsGetsThemOnSaveAndARemovedColumnIsDropped()
        Dim project As New SprintProject With {.Name = "Bare", .Settings = Nothing}
        Dim column As New BoardColumn With {.Name = "Old"}
        project.BoardColumns.Add(column)
        Dim settings As New SprintProjectSettingsViewModel(NewProjectService(project))
        Assert.Equal(("Sprint {n}", "$"), (settings.SprintNamingPattern, settings.Currency))

        settings.RemoveColumnCommand.Execute(column)
        settings.Currency = "€"
        settings.SaveCommand.Execute(Nothing)

        Assert.Empty(project.BoardColumns)
        Assert.Equal(("€", "Sprint {n}"), (project.Settings.Currency, project.Settings.SprintNamingPattern))
    End Sub

End Class
