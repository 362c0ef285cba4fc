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
        ' The column's status, WIP limit and colour are set to values other than the defaults, so
        ' the test can show that they survive the save unchanged.
        Dim toDo As New BoardColumn With {.Name = "To Do", .MappedStatus = SprintItemStatus.InProgress, .WipLimit = 3, .Color = "#F00"}
        project.BoardColumns.Add(toDo)
        project.DefinitionOfDone.Add("Tested")
        Dim service = NewProjectService(project)
        Dim path = TempPath(".sprint")
        Try
            ' Saving to a file first clears the unsaved flag. That way the later True can only
            ' come from the settings screen's Save.
            service.SaveProjectAs(path)
            Dim settings As New SprintProjectSettingsViewModel(service)
            Assert.Equal(("Before", "Tested"), (settings.ProjectName, Assert.Single(settings.DefinitionOfDone)))

            settings.ProjectName = "After"
            settings.Methodology = MethodologyTemplate.Kanban
            settings.BoardColumns(0).Name = "Doing"
            settings.AddColumnCommand.Execute(Nothing)
            settings.BoardColumns(1).Name = "Review"
            settings.AddDodItemCommand.Execute(Nothing)
            settings.DefinitionOfDone(1) = "Reviewed"
            ' The screen's edits have not reached the project yet. The name, the original column
            ' object and both list counts are all as they were before.
            Assert.Equal(("Before", "To Do", 1, 1), (project.Name, toDo.Name, project.BoardColumns.Count, project.DefinitionOfDone.Count))
            Assert.False(service.HasUnsavedChanges)

            settings.SaveCommand.Execute(Nothing)

            Assert.Equal(("After", MethodologyTemplate.Kanban), (project.Name, project.Methodology))
            ' Save numbers the columns by their position in the screen's list, starting at 0.
            Assert.Equal({("Doing", 0), ("Review", 1)}, project.BoardColumns.Select(Function(column) (column.Name, column.SortOrder)))
            Dim saved = project.BoardColumns(0)
            ' The first saved column keeps the original column's Id and its other fields. Only its
            ' name takes the edit.
            Assert.Equal((toDo.Id, SprintItemStatus.InProgress, 3, "#F00"), (saved.Id, saved.MappedStatus, saved.WipLimit.Value, saved.Color))
            Assert.Equal({"Tested", "Reviewed"}, project.DefinitionOfDone)
            Assert.True(service.HasUnsavedChanges)

            ' Editing a screen row after Save leaves the project's column untouched, so Save
            ' stores copies rather than the rows themselves.
            settings.BoardColumns(0).Name = "Doing 2"
            Assert.Equal("Doing", saved.Name)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ProjectWithoutSettingsGetsThemOnSaveAndARemovedColumnIsDropped()
        ' Settings is Nothing, so the screen must work from defaults.
        Dim project As New SprintProject With {.Name = "Bare", .Settings = Nothing}
        project.BoardColumns.Add(New BoardColumn With {.Name = "Old"})
        Dim settings As New SprintProjectSettingsViewModel(NewProjectService(project))
        ' With no settings object, the screen shows the default naming pattern and currency.
        Assert.Equal(("Sprint {n}", "$"), (settings.SprintNamingPattern, settings.Currency))

        settings.RemoveColumnCommand.Execute(settings.BoardColumns(0))
        settings.Currency = "€"
        settings.SaveCommand.Execute(Nothing)

        Assert.Empty(project.BoardColumns)
        ' Save creates the Settings object. It holds the edited currency and the untouched default
        ' pattern.
        Assert.Equal(("€", "Sprint {n}"), (project.Settings.Currency, project.Settings.SprintNamingPattern))
    End Sub

End Class
