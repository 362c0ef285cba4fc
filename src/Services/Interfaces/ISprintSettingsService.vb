' Declares application settings: a recent-projects list removed by file path, with name and
' methodology stored as strings. It also holds saved window size, position and maximized state,
' persisted through Save and Load.
Imports System.Collections.Generic

Namespace Services.Interfaces

    Public Interface ISprintSettingsService

        ReadOnly Property RecentProjects As List(Of RecentProjectEntry)

        Sub AddRecentProject(filePath As String, projectName As String, methodology As String)
        Sub RemoveRecentProject(filePath As String)
        Sub SaveWindowState(width As Double, height As Double, left As Double, top As Double, isMaximized As Boolean)
        Function GetWindowState() As WindowStateInfo
        Sub Save()
        Sub Load()

    End Interface

End Namespace
