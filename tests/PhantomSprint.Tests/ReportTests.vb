Imports System.IO
Imports Phantom_Planner.Models.Enums
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services
Imports UglyToad.PdfPig
Imports Xunit

''' <summary>
''' The screens' export commands ask for a file through a SaveFileDialog, which cannot run here, so
''' the report service they call is called directly.
''' </summary>
Public Class ReportTests

    <Fact>
    Public Sub VelocityCsvHasARowPerCompletedSprintOldestFirst()
        Dim path = TempPath(".csv")
        Try
            ' The array lists Sprint 2 first, but the CSV below puts the earlier Sprint 1 first,
            ' and the added sprint still in Planning gets no row.
            Dim sprints = TwoCompletedSprints().ToList()
            sprints.Add(New Sprint With {.Name = "Planned", .Status = SprintStatus.Planning})

            Call New SprintReportService().ExportVelocityReportCsv(sprints, path)

            ' Dates are written as yyyy-MM-dd, and the Velocity column repeats the completed
            ' points.
            Assert.Equal({"Sprint,Start Date,End Date,Committed,Completed,Velocity",
                          "Sprint 1,2024-03-04,2024-03-17,8,5,5",
                          "Sprint 2,2024-03-18,2024-03-31,11,11,11"}, File.ReadAllLines(path))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub BacklogAndTeamCsvsHaveARowPerItemAndMember()
        Dim backlogPath = TempPath(".csv")
        Dim teamPath = TempPath(".csv")
        Try
            Dim epicId = Guid.NewGuid()
            Dim assigneeId = Guid.NewGuid()
            ' The first item fills every column; the second keeps its defaults, to show how unset
            ' values are written.
            Dim backlog = {
                New BacklogItem With {.Title = "Crash on save", .ItemType = BacklogItemType.Bug, .Status = SprintItemStatus.InProgress, .Priority = TaskPriority.High, .StoryPoints = 5,
                    .EpicId = epicId, .AssigneeId = assigneeId, .CreatedDate = New Date(2024, 3, 1), .DueDate = New Date(2024, 3, 9), .RolloverCount = 1},
                New BacklogItem With {.Title = "Spike", .CreatedDate = New Date(2024, 3, 2)}}
            Dim team = {New TeamMember With {.FirstName = "Ana", .LastName = "Lima", .Role = TeamRole.Tester, .Email = "ana@example.org", .DefaultCapacityHours = 30},
                        New TeamMember With {.FirstName = "Bo", .IsActive = False}}

            Call New SprintReportService().ExportBacklogReportCsv(backlog, backlogPath)
            Call New SprintReportService().ExportTeamReportCsv(team, teamPath)

            ' Unset story points, epic, assignee and due date become empty fields, defaults come
            ' out as UserStory, Backlog, Important and 0 rollovers, and enum values are written by
            ' name, as InProgress shows.
            Assert.Equal({"Title,Type,Status,Priority,Story Points,Epic,Assignee,Created,Due Date,Rollover Count",
                          $"Crash on save,Bug,InProgress,High,5,{epicId},{assigneeId},2024-03-01,2024-03-09,1",
                          "Spike,UserStory,Backlog,Important,,,,2024-03-02,,0"}, File.ReadAllLines(backlogPath))
            ' A member without a last name is written by first name alone, and an unset role and
            ' capacity come out as Developer and 0.
            Assert.Equal({"Name,Role,Email,Active,Capacity (hrs)",
                          "Ana Lima,Tester,ana@example.org,True,30",
                          "Bo,Developer,,False,0"}, File.ReadAllLines(teamPath))
        Finally
            File.Delete(backlogPath)
            File.Delete(teamPath)
        End Try
    End Sub

    ''' <summary>
    ''' Each PDF export is read back for its document title and one row of its text.
    ''' </summary>
    <Fact>
    Public Sub EachPdfExportCarriesItsTitleAndRows()
        ' sprints(0) is named "Sprint 2" and sprints(1) "Sprint 1"; the summary title and the
        ' retrospective heading below depend on that order.
        Dim sprints = TwoCompletedSprints()
        Dim project As New SprintProject With {.Name = "Reports"}
        Dim epic As New Epic With {.Name = "Search", .Status = EpicStatus.InProgress}
        project.Epics.Add(epic)
        ' Both items belong to the first sprint and to the Search epic, which therefore holds 12
        ' points, 8 of them Done.
        project.Backlog.Add(New BacklogItem With {.Title = "Export", .StoryPoints = 8, .Status = SprintItemStatus.Done, .SprintId = sprints(0).Id, .EpicId = epic.Id})
        project.Backlog.Add(New BacklogItem With {.Title = "Docs", .StoryPoints = 4, .Status = SprintItemStatus.ToDo, .SprintId = sprints(0).Id, .EpicId = epic.Id})
        project.Impediments.Add(New Impediment With {.Title = "Server down", .SprintId = sprints(0).Id})
        Dim retro As New SprintRetrospective With {.SprintId = sprints(1).Id, .Date = New Date(2024, 3, 18), .TeamMood = 4}
        retro.WentWell.Add(New RetroItem With {.Text = "Pairing", .Votes = 2})
        retro.ActionItems.Add(New RetroItem With {.Text = "Fix the build", .IsCompleted = True})
        Dim reports As New SprintReportService()
        Dim path = TempPath(".pdf")
        Try
            reports.ExportSprintSummaryPdf(sprints(0), project, path)
            Dim summary = ReadPdf(path)
            Assert.Equal("Sprint Summary: Sprint 2", summary.Title)
            ' Each item is printed as its status in brackets, its title and its points.
            Assert.Contains("[Done] Export (8 pts)", summary.Text)
            Assert.Contains("[ToDo] Docs (4 pts)", summary.Text)
            Assert.Contains("Impediments: 1 [Open] Server down", summary.Text)

            reports.ExportVelocityReportPdf(sprints, project, path)
            Dim velocity = ReadPdf(path)
            Assert.Equal("Velocity Report", velocity.Title)
            ' Splitting the text on the title and skipping the part before the first match leaves
            ' a single part only when the title appears exactly once.
            Assert.Single(velocity.Text.Split("Velocity Report").Skip(1))
            Assert.Contains("Sprint 1 8 5 5", velocity.Text)
            ' (5 + 11) / 2 = 8 over the two completed sprints.
            Assert.Contains("Average Velocity: 8", velocity.Text)

            reports.ExportBacklogReportPdf(project.Backlog, project, path)
            Dim backlog = ReadPdf(path)
            Assert.Equal("Backlog Report", backlog.Title)
            Assert.Contains("Total Items: 2", backlog.Text)
            Assert.Contains("Docs UserStory ToDo 4", backlog.Text)

            reports.ExportRetrospectiveReportPdf({retro}, sprints, path)
            Dim retrospective = ReadPdf(path)
            Assert.Equal("Retrospective Report", retrospective.Title)
            ' The retrospective finds its sprint's name through SprintId, here "Sprint 1", and
            ' prints its own date and its mood out of 5.
            Assert.Contains("--- Sprint 1 (2024-03-18) --- Team Mood: 4/5", retrospective.Text)
            Assert.Contains("+ Pairing (votes: 2)", retrospective.Text)
            Assert.Contains("[x] Fix the build", retrospective.Text)

            ' With a velocity of 3, the epic's 4 remaining points need 4 / 3 ≈ 1.33 sprints, shown
            ' as ~2, and 8 of 12 points done give 67%.
            reports.ExportReleaseForecastPdf(project.Epics, project.Backlog, 3, path)
            Dim forecast = ReadPdf(path)
            Assert.Equal("Release Forecast Report", forecast.Title)
            Assert.Contains("Epic: Search Status: InProgress Progress: 8/12 pts (67%) Remaining: 4 pts (~2 sprints)", forecast.Text)
        Finally
            File.Delete(path)
        End Try
    End Sub

    ''' <summary>
    ''' Without a velocity the forecast cannot count sprints, but a finished epic needs none.
    ''' </summary>
    <Fact>
    Public Sub ReleaseForecastWithoutVelocitySaysUnknownUnlessNothingRemains()
        Dim open As New Epic With {.Name = "Open"}
        Dim finished As New Epic With {.Name = "Finished"}
        Dim backlog = {New BacklogItem With {.StoryPoints = 5, .EpicId = open.Id},
                       New BacklogItem With {.StoryPoints = 3, .EpicId = finished.Id, .Status = SprintItemStatus.Done}}
        Dim path = TempPath(".pdf")
        Try
            ' A velocity of 0 leaves no way to count sprints for open work, so that count is shown
            ' as unknown.
            Call New SprintReportService().ExportReleaseForecastPdf({open, finished}, backlog, 0, path)

            Dim text = ReadPdf(path).Text
            Assert.Contains("Epic: Open Status: Proposed Progress: 0/5 pts (0%) Remaining: 5 pts (~unknown sprints)", text)
            ' The finished epic has no points remaining and so shows ~0 sprints despite the zero
            ' velocity; both epics show the default status Proposed.
            Assert.Contains("Epic: Finished Status: Proposed Progress: 3/3 pts (100%) Remaining: 0 pts (~0 sprints)", text)
        Finally
            File.Delete(path)
        End Try
    End Sub

    ''' <summary>
    ''' Sprint 1 commits 8 and completes 5; sprint 2 commits and completes 11.
    ''' </summary>
    Private Shared Function TwoCompletedSprints() As Sprint()
        ' Sprint 2 is listed first on purpose, so the tests can check how each export orders its
        ' sprints.
        Return {New Sprint With {.Name = "Sprint 2", .Status = SprintStatus.Completed, .StartDate = New Date(2024, 3, 18), .EndDate = New Date(2024, 3, 31), .CommittedPoints = 11, .CompletedPoints = 11},
                New Sprint With {.Name = "Sprint 1", .Status = SprintStatus.Completed, .StartDate = New Date(2024, 3, 4), .EndDate = New Date(2024, 3, 17), .CommittedPoints = 8, .CompletedPoints = 5}}
    End Function

    ''' <summary>
    ''' The document title and the words of every page joined by single spaces.
    ''' </summary>
    Private Shared Function ReadPdf(path As String) As (Title As String, Text As String)
        ' The Using block closes the document before the caller overwrites or deletes the file.
        Using document = PdfDocument.Open(path)
            ' Words from every page are joined by single spaces, so the asserts match text
            ' whatever its line breaks or column layout.
            Return (document.Information.Title, String.Join(" ", document.GetPages().SelectMany(Function(page) page.GetWords()).Select(Function(word) word.Text)))
        End Using
    End Function

End Class
