Imports System.IO
Imports Phantom_Sprint.Services
Imports Xunit

Public Class SettingsTests

    ''' <summary>
    ''' The settings file lives in the user's application-data folder, which the service does not
    ''' let a caller move, so the real file is used and put back afterwards.
    ''' </summary>
    <Fact>
    Public Sub RecentProjectsAndWindowStateAreReadBack()
        Dim settingsFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PhantomSprint", "settings.json")
        Dim original = If(File.Exists(settingsFile), File.ReadAllText(settingsFile), Nothing)
        Try
            Dim saved As New SprintSettingsService()
            saved.AddRecentProject("/tmp/a.sprint", "Alpha", "Scrum")
            saved.AddRecentProject("/tmp/b.sprint", "Beta", "Kanban")
            saved.SaveWindowState(1024, 768, 10, 20, True)

            Dim loaded As New SprintSettingsService()
            loaded.Load()
            Assert.Equal({"Beta", "Alpha"}, loaded.RecentProjects.Take(2).Select(Function(r) r.ProjectName))
            Assert.Equal("/tmp/b.sprint", loaded.RecentProjects(0).FilePath)
            Dim state = loaded.GetWindowState()
            Assert.Equal((1024.0, 768.0, 10.0, 20.0, True), (state.Width, state.Height, state.Left, state.Top, state.IsMaximized))
        Finally
            If original Is Nothing Then
                File.Delete(settingsFile)
            Else
                File.WriteAllText(settingsFile, original)
            End If
        End Try
    End Sub

End Class
