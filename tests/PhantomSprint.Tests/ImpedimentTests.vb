Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.ViewModels
Imports Xunit

''' <summary>
''' The impediments screen, built as ShellViewModel builds it for "blockers".
''' </summary>
Public Class ImpedimentTests

    ''' <summary>
    ''' The add command hands a new impediment to the edit dialog and keeps it only when the dialog
    ''' returns True; the fake's Edit delegate stands in for that dialog, sets the title and
    ''' accepts.
    ''' </summary>
    <Fact>
    Public Sub AddKeepsTheImpedimentTheEditorFilledOnTheActiveSprint()
        Dim service = NewProjectService()
        Dim sprint = service.CreateSprint("Sprint 1", String.Empty, Date.Today, Date.Today.AddDays(13))
        ' Starting the sprint makes it the active sprint, and the asserts below show that the
        ' added impediment takes this sprint's Id and begins in the Open status.
        service.StartSprint(sprint.Id)
        Dim dialogs As New FakeDialogService()
        dialogs.Edit = Function(target)
                           DirectCast(target, Impediment).Title = "No test server"
                           Return True
                       End Function
        Dim impediments As New ImpedimentListViewModel(service, dialogs)

        impediments.AddImpedimentCommand.Execute(Nothing)
        Dim added = Assert.Single(service.CurrentProject.Impediments)
        Assert.Equal(("No test server", ImpedimentStatus.Open, sprint.Id), (added.Title, added.Status, added.SprintId.Value))
        ' The one object held by the service's project is also the only entry in the screen's
        ' filtered list, and OpenCount counts it.
        Assert.Same(added, Assert.Single(impediments.FilteredImpediments))
        Assert.Equal(1, impediments.OpenCount)

        ' An editor that returns False cancels the add, so the project still holds only the first
        ' impediment.
        dialogs.Edit = Function(target) False
        impediments.AddImpedimentCommand.Execute(Nothing)
        Assert.Single(service.CurrentProject.Impediments)
    End Sub

    <Fact>
    Public Sub ResolveSetsTheDateAndUnblocksLinkedItems()
        Dim project As New SprintProject With {.Name = "Resolve"}
        ' Raised four days before today and resolved today, this impediment gives the average
        ' resolution of 4.0 days asserted below.
        Dim impediment As New Impediment With {.Title = "Blocker", .RaisedDate = Date.Today.AddDays(-4)}
        Dim blocked As New BacklogItem With {.Status = SprintItemStatus.Blocked, .BlockedReason = "Blocked", .LinkedImpedimentId = impediment.Id}
        project.Impediments.Add(impediment)
        project.Backlog.Add(blocked)
        Dim impediments As New ImpedimentListViewModel(NewProjectService(project), New FakeDialogService())

        impediments.ResolveImpedimentCommand.Execute(impediment)
        Assert.Equal((ImpedimentStatus.Resolved, Date.Today), (impediment.Status, impediment.ResolvedDate.Value))
        Assert.Equal((SprintItemStatus.ToDo, String.Empty), (blocked.Status, blocked.BlockedReason))
        Assert.Equal((0, 4.0), (impediments.OpenCount, impediments.AverageResolutionDays))
    End Sub

    <Fact>
    Public Sub EscalatedImpedimentsStillCountAsOpen()
        Dim project As New SprintProject With {.Name = "Escalate"}
        Dim impediment As New Impediment With {.Title = "Blocker"}
        project.Impediments.Add(impediment)
        Dim impediments As New ImpedimentListViewModel(NewProjectService(project), New FakeDialogService())

        ' Escalated is its own status, which the filter can select on its own, yet OpenCount still
        ' counts it as open.
        impediments.EscalateImpedimentCommand.Execute(impediment)
        Assert.Equal(ImpedimentStatus.Escalated, impediment.Status)
        Assert.Equal(1, impediments.OpenCount)
        impediments.FilterStatus = ImpedimentStatus.Escalated
        Assert.Same(impediment, Assert.Single(impediments.FilteredImpediments))
    End Sub

    <Fact>
    Public Sub DeleteAfterConfirmationRemovesItAndUnlinksItsItems()
        Dim project As New SprintProject With {.Name = "Delete"}
        Dim impediment As New Impediment With {.Title = "Blocker"}
        Dim blocked As New BacklogItem With {.Status = SprintItemStatus.Blocked, .LinkedImpedimentId = impediment.Id}
        project.Impediments.Add(impediment)
        project.Backlog.Add(blocked)
        Dim dialogs As New FakeDialogService With {.Confirm = False}
        Dim impediments As New ImpedimentListViewModel(NewProjectService(project), dialogs)

        ' With Confirm False the delete is refused and the impediment stays in the project.
        impediments.DeleteImpedimentCommand.Execute(impediment)
        Assert.Single(project.Impediments)

        dialogs.Confirm = True
        impediments.DeleteImpedimentCommand.Execute(impediment)
        Assert.Empty(project.Impediments)
        Assert.Empty(impediments.AllImpediments)
        Assert.Equal((False, SprintItemStatus.ToDo), (blocked.LinkedImpedimentId.HasValue, blocked.Status))
    End Sub

End Class
