Imports System.IO
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.ViewModels
Imports Xunit

''' <summary>
''' The product backlog screen, built as ShellViewModel builds it for "backlog".
''' </summary>
Public Class BacklogTests

    <Fact>
    Public Sub AddItemKeepsTheItemTheEditorFilledAndDropsACancelledOne()
        Dim service = NewProjectService()
        Dim dialogs As New FakeDialogService()
        dialogs.Edit = Function(target)
                           DirectCast(target, BacklogItem).Title = "Login page"
                           Return True
                       End Function
        Dim backlog As New ProductBacklogViewModel(service, dialogs)

        backlog.AddItemCommand.Execute("Bug")
        Dim added = Assert.Single(service.CurrentProject.Backlog)
        Assert.Equal(("Login page", BacklogItemType.Bug, SprintItemStatus.Backlog), (added.Title, added.ItemType, added.Status))
        Assert.Same(added, Assert.Single(backlog.FilteredItems))

        dialogs.Edit = Function(target) False
        backlog.AddItemCommand.Execute(Nothing)
        Assert.Single(service.CurrentProject.Backlog)
        Assert.Single(backlog.FilteredItems)
    End Sub

    <Fact>
    Public Sub EditItemSavesTheEditorsChangesAndMarksTheProjectUnsaved()
        Dim project As New SprintProject With {.Name = "Edit"}
        Dim item As New BacklogItem With {.Title = "Old title"}
        project.Backlog.Add(item)
        Dim service = NewProjectService(project)
        Dim path = TempPath(".sprint")
        Try
            service.SaveProjectAs(path)
            Dim dialogs As New FakeDialogService()
            dialogs.Edit = Function(target)
                               DirectCast(target, BacklogItem).Title = "New title"
                               Return True
                           End Function
            Dim backlog As New ProductBacklogViewModel(service, dialogs)
            backlog.SearchText = "new"
            Assert.Empty(backlog.FilteredItems)

            backlog.EditItemCommand.Execute(item)
            Assert.Equal("New title", item.Title)
            Assert.Same(item, Assert.Single(backlog.FilteredItems))
            Assert.True(service.HasUnsavedChanges)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSelectedItemOnlyAfterConfirmation()
        Dim project As New SprintProject With {.Name = "Delete"}
        Dim item As New BacklogItem With {.Title = "Doomed"}
        project.Backlog.Add(item)
        Dim dialogs As New FakeDialogService With {.Confirm = False}
        Dim backlog As New ProductBacklogViewModel(NewProjectService(project), dialogs)
        backlog.SelectedItem = item

        backlog.DeleteItemCommand.Execute(Nothing)
        Assert.Single(project.Backlog)
        Assert.Single(backlog.FilteredItems)

        dialogs.Confirm = True
        backlog.DeleteItemCommand.Execute(Nothing)
        Assert.Empty(project.Backlog)
        Assert.Empty(backlog.FilteredItems)
        Assert.Null(backlog.SelectedItem)
    End Sub

    <Fact>
    Public Sub TypeStatusAndTextFiltersNarrowTheListAndClearFiltersRestoresIt()
        Dim project As New SprintProject With {.Name = "Filters"}
        Dim story As New BacklogItem With {.Title = "Checkout", .ItemType = BacklogItemType.UserStory, .SortOrder = 0}
        Dim bug As New BacklogItem With {.Title = "Crash", .Description = "On CHECKOUT", .ItemType = BacklogItemType.Bug, .Status = SprintItemStatus.Ready, .SortOrder = 1}
        Dim chore As New BacklogItem With {.Title = "Update tools", .ItemType = BacklogItemType.Chore, .SortOrder = 2}
        For Each item In {story, bug, chore}
            project.Backlog.Add(item)
        Next
        Dim backlog As New ProductBacklogViewModel(NewProjectService(project), New FakeDialogService())
        Assert.Equal({story, bug, chore}, backlog.FilteredItems)

        backlog.SearchText = "checkout"
        Assert.Equal({story, bug}, backlog.FilteredItems)
        backlog.FilterType = BacklogItemType.Bug
        Assert.Equal({bug}, backlog.FilteredItems)
        backlog.SearchText = String.Empty
        backlog.FilterType = Nothing
        backlog.FilterStatus = SprintItemStatus.Backlog
        Assert.Equal({story, chore}, backlog.FilteredItems)

        backlog.ClearFiltersCommand.Execute(Nothing)
        Assert.Equal({story, bug, chore}, backlog.FilteredItems)
    End Sub

    <Fact>
    Public Sub BulkAssignToSprintPutsTheSelectedItemInTheSprint()
        Dim project As New SprintProject With {.Name = "Bulk"}
        Dim item As New BacklogItem With {.Title = "Search"}
        project.Backlog.Add(item)
        Dim service = NewProjectService(project)
        Dim sprint = service.CreateSprint("Sprint 1", String.Empty, Date.Today, Date.Today.AddDays(13))
        Dim backlog As New ProductBacklogViewModel(service, New FakeDialogService())
        backlog.SelectedItem = item

        backlog.BulkAssignToSprintCommand.Execute(sprint.Id)
        Assert.Equal(sprint.Id, item.SprintId)
        Assert.Equal(SprintItemStatus.ToDo, item.Status)
        Assert.Equal({item.Id}, sprint.ItemIds)
    End Sub

End Class
