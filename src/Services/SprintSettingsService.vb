Imports System.IO
Imports System.Text.Json
Imports Phantom_Planner.Helpers
Imports Phantom_Sprint.Services.Interfaces

Namespace Services
''' <summary>
''' Manages application-level settings persistence including
''' recent projects list and window state/restoration.
''' </summary>
Public Class SprintSettingsService
    Implements Interfaces.ISprintSettingsService

    ''' <summary>
    ''' Settings live in the user's roaming application-data folder and are shared by every instance
    ''' of this class.
    ''' </summary>
    Private Shared ReadOnly SettingsFolder As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PhantomSprint")
    Private Shared ReadOnly SettingsFilePath As String =
        Path.Combine(SettingsFolder, "settings.json")

    Private _recentProjects As New List(Of RecentProjectEntry)()
    Private _windowState As New WindowStateInfo()
    Private ReadOnly _serializerOptions As New JsonSerializerOptions With {
        .WriteIndented = True,
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase
    }

    ''' <summary>
    ''' Gets the list of recently opened projects.
    ''' </summary>
    Public ReadOnly Property RecentProjects As List(Of RecentProjectEntry) _
        Implements Interfaces.ISprintSettingsService.RecentProjects
        Get
            ' Returns the live list, not a copy. Edits made through it are written on the next
            ' Save without the duplicate check or the cap of 10.
            Return _recentProjects
        End Get
    End Property

    ''' <summary>
    ''' Adds a project to the recent projects list (maintains max of 10 entries).
    ''' </summary>
    Public Sub AddRecentProject(filePath As String, projectName As String, methodology As String) _
        Implements Interfaces.ISprintSettingsService.AddRecentProject
        ' Remove existing entry for same file path
        _recentProjects.RemoveAll(Function(r) String.Equals(r.FilePath, filePath, StringComparison.OrdinalIgnoreCase))

        ' Add at front
        _recentProjects.Insert(0, New RecentProjectEntry With {
            .FilePath = filePath,
            .ProjectName = projectName,
            .Methodology = methodology,
            .LastOpened = DateTime.Now
        })

        ' Trim to max 10
        If _recentProjects.Count > 10 Then
            ' Keeps the 10 newest entries. For example, 11 entries after the insert means index
            ' 10, the oldest, is dropped.
            _recentProjects.RemoveRange(10, _recentProjects.Count - 10)
        End If

        Save()
    End Sub

    ''' <summary>
    ''' Removes a project from the recent projects list.
    ''' </summary>
    Public Sub RemoveRecentProject(filePath As String) _
        Implements Interfaces.ISprintSettingsService.RemoveRecentProject
        ' Matching ignores case, as AddRecentProject does. A path that isn't listed still rewrites
        ' the file.
        _recentProjects.RemoveAll(Function(r) String.Equals(r.FilePath, filePath, StringComparison.OrdinalIgnoreCase))
        Save()
    End Sub

    ''' <summary>
    ''' Saves the current window position, size, and state.
    ''' </summary>
    Public Sub SaveWindowState(width As Double, height As Double,
                                left As Double, top As Double,
                                isMaximized As Boolean) _
        Implements Interfaces.ISprintSettingsService.SaveWindowState
        ' A new object is stored, so an instance returned earlier by GetWindowState keeps its old
        ' values.
        _windowState = New WindowStateInfo With {
            .Width = width,
            .Height = height,
            .Left = left,
            .Top = top,
            .IsMaximized = isMaximized
        }
        Save()
    End Sub

    ''' <summary>
    ''' Retrieves the saved window state.
    ''' </summary>
    Public Function GetWindowState() As WindowStateInfo _
        Implements Interfaces.ISprintSettingsService.GetWindowState
        Return _windowState
    End Function

    ''' <summary>
    ''' Persists all settings to disk.
    ''' </summary>
    Public Sub Save() Implements Interfaces.ISprintSettingsService.Save
        ' Any failure is swallowed, so memory and disk can silently differ.
        Try
            If Not Directory.Exists(SettingsFolder) Then
                Directory.CreateDirectory(SettingsFolder)
            End If

            Dim data As New SettingsData With {
                .RecentProjects = _recentProjects,
                .WindowState = _windowState
            }

            ' Load uses the same options, so the camelCase property names round-trip.
            Dim json = JsonSerializer.Serialize(data, _serializerOptions)
            AtomicFile.WriteAllText(SettingsFilePath, json)
        Catch ex As Exception
            ' Silently fail for settings persistence errors
        End Try
    End Sub

    ''' <summary>
    ''' Loads all settings from disk.
    ''' </summary>
    Public Sub Load() Implements Interfaces.ISprintSettingsService.Load
        Try
            ' With no file, the current in-memory values stay, which are the defaults on first
            ' run.
            If Not File.Exists(SettingsFilePath) Then Return

            Dim json = File.ReadAllText(SettingsFilePath)
            ' A malformed file throws and is caught, leaving the previous state in place.
            Dim data = JsonSerializer.Deserialize(Of SettingsData)(json, _serializerOptions)

            If data IsNot Nothing Then
                ' The loaded list is neither deduplicated nor trimmed to 10. Only AddRecentProject
                ' enforces those rules.
                _recentProjects = If(data.RecentProjects,
                    New List(Of RecentProjectEntry)())
                ' Drop any null or blank-path entries.
                _recentProjects.RemoveAll(Function(entry)
                                              Return entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.FilePath)
                                          End Function)

                _windowState = If(data.WindowState, New WindowStateInfo())

                ' NaN, infinity, zero or a negative size fall back to 1280 x 720.
                If Not Double.IsFinite(_windowState.Width) OrElse _windowState.Width <= 0 Then
                    _windowState.Width = 1280
                End If
                If Not Double.IsFinite(_windowState.Height) OrElse _windowState.Height <= 0 Then
                    _windowState.Height = 720
                End If
                ' Only non-finite positions are reset. Negative coordinates are kept, because
                ' windows on a monitor left of or above the primary one have them.
                If Not Double.IsFinite(_windowState.Left) Then
                    _windowState.Left = 100
                End If
                If Not Double.IsFinite(_windowState.Top) Then
                    _windowState.Top = 100
                End If
            End If
        Catch ex As Exception
            ' Silently fail for settings load errors (use defaults)
        End Try
    End Sub

    ''' <summary>
    ''' Internal data container for serialization.
    ''' </summary>
    Private Class SettingsData
        ''' <summary>
        ''' This is Nothing when the key is absent, and Load substitutes defaults.
        ''' </summary>
        Public Property RecentProjects As List(Of RecentProjectEntry)
        Public Property WindowState As WindowStateInfo
    End Class
End Class
End Namespace
