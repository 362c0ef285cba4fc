Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows.Threading
Imports Phantom_Planner.Helpers
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Services.Interfaces

Namespace Services

    ''' <summary>
    ''' Handles saving and loading sprint projects as JSON files with periodic auto-save.
    ''' </summary>
    Public Class SprintFileService
        Implements ISprintFileService

        Private ReadOnly _serializerOptions As JsonSerializerOptions

        Sub New()
            _serializerOptions = New JsonSerializerOptions() With {
                .WriteIndented = True,
                .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
                .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull
            }
            ' Enums are written as camelCase strings, and reading still accepts plain integer
            ' values.
            _serializerOptions.Converters.Add(New JsonStringEnumConverter(JsonNamingPolicy.CamelCase, True))
        End Sub

        ' === Serialization / Deserialization ===

        ''' <summary>
        ''' Serializes a sprint project to a JSON string (without writing to disk).
        ''' </summary>
        Public Function SerializeProject(project As SprintProject) As String Implements ISprintFileService.SerializeProject
            ' This version string must match the check in DeserializeProject. Changing only one of
            ' them makes every saved file fail to load.
            Dim wrapper As New SprintProjectFileWrapper With {.SchemaVersion = "1.0", .Project = project}
            Return JsonSerializer.Serialize(wrapper, _serializerOptions)
        End Function

        ''' <summary>
        ''' Deserializes JSON string to a sprint project.
        ''' </summary>
        Public Function DeserializeProject(json As String) As SprintProject Implements ISprintFileService.DeserializeProject
            Dim wrapper = JsonSerializer.Deserialize(Of SprintProjectFileWrapper)(json, _serializerOptions)
            If wrapper Is Nothing OrElse wrapper.Project Is Nothing Then
                Throw New InvalidOperationException("Invalid sprint project file format.")
            End If
            ' This runs after the null checks. A missing version, or any value other than "1.0",
            ' is rejected here.
            If wrapper.SchemaVersion <> "1.0" Then
                Throw New InvalidOperationException("Unsupported sprint project file version.")
            End If
            ' Callers always receive the project after normalization, never the raw deserialized
            ' object.
            ProjectFileValidation.Normalize(wrapper.Project)
            Return wrapper.Project
        End Function

        ' === Save / Load ===

        ''' <summary>
        ''' Saves the sprint project to a file.
        ''' </summary>
        Public Function SaveToFile(project As SprintProject, filePath As String) As Boolean Implements ISprintFileService.SaveToFile
            ' The old value is kept so that a failed save leaves ModifiedDate as it was.
            Dim previousModified As DateTime = project.ModifiedDate

            Try
                project.ModifiedDate = DateTime.Now
                Dim json As String = SerializeProject(project)
                AtomicFile.WriteAllText(filePath, json)
                ' This is the baseline for auto-save change detection. It is set only after the
                ' write succeeds and includes the new ModifiedDate.
                _savedJson = json
                _savedFilePath = Path.GetFullPath(filePath)

                ' Delete stale auto-save file after successful main save.
                ' If the autosave file is locked (e.g. cloud sync in progress),
                ' log and continue — it will be overwritten on the next autosave cycle.
                Dim autoSavePath = filePath & ".autosave"
                Try
                    If File.Exists(autoSavePath) Then
                        File.Delete(autoSavePath)
                    End If
                Catch ex As IOException
                    Trace.TraceWarning(ex.Message)
                Catch ex As UnauthorizedAccessException
                    Trace.TraceWarning(ex.Message)
                End Try

                Return True
            Catch ex As Exception
                ' Any exception in the save, including from serialization, returns False instead
                ' of propagating.
                project.ModifiedDate = previousModified
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Loads a sprint project from a file.
        ''' </summary>
        Public Function LoadFromFile(filePath As String) As SprintProject Implements ISprintFileService.LoadFromFile
            If Not File.Exists(filePath) Then
                Throw New FileNotFoundException("Sprint project file not found.", filePath)
            End If

            Dim json As String = File.ReadAllText(filePath)
            Dim project As SprintProject = DeserializeProject(json)
            ' Re-serializing gives the same formatting and normalization that auto-save produces.
            ' Raw file text could differ in whitespace and never compare equal.
            _savedJson = SerializeProject(project)
            _savedFilePath = Path.GetFullPath(filePath)
            Return project
        End Function

        ' === Auto-Save ===

        ' Auto-save state
        Private _autoSaveTimer As DispatcherTimer
        Private _autoSaveProject As SprintProject
        Private _autoSaveFilePath As String
        Private _savedJson As String
        Private _savedFilePath As String

        ''' <summary>
        ''' Raised on the UI thread after each successful auto-save.
        ''' </summary>
        Public Event AutoSaved As EventHandler Implements ISprintFileService.AutoSaved

        ''' <summary>
        ''' Starts periodic auto-save for the given project and file.
        ''' </summary>
        Public Sub StartAutoSave(project As SprintProject, filePath As String, intervalMinutes As Integer) Implements ISprintFileService.StartAutoSave
            StopAutoSave()

            ' Only load savedJson from disk if SaveToFile or LoadFromFile hasn't already
            ' established it for this path, so the first autosave skips when nothing changed.
            If Not String.Equals(_savedFilePath, Path.GetFullPath(filePath), StringComparison.OrdinalIgnoreCase) Then
                ' An unreadable or invalid existing file throws here. StopAutoSave has already
                ' run, so no timer is left active.
                _savedJson = If(File.Exists(filePath),
                                SerializeProject(DeserializeProject(File.ReadAllText(filePath))),
                                Nothing)
                _savedFilePath = Path.GetFullPath(filePath)
            End If

            _autoSaveProject = project
            _autoSaveFilePath = filePath
            ' The interval is at least one minute, so 0 or a negative value gives 1 minute.
            _autoSaveTimer = New DispatcherTimer() With {.Interval = TimeSpan.FromMinutes(Math.Max(1, intervalMinutes))}
            AddHandler _autoSaveTimer.Tick, AddressOf OnAutoSaveTick
            _autoSaveTimer.Start()
        End Sub

        ''' <summary>
        ''' Stops the auto-save timer.
        ''' </summary>
        Public Sub StopAutoSave() Implements ISprintFileService.StopAutoSave
            If _autoSaveTimer IsNot Nothing Then
                _autoSaveTimer.Stop()
                ' The handler is removed so the discarded timer holds no reference back to this
                ' service.
                RemoveHandler _autoSaveTimer.Tick, AddressOf OnAutoSaveTick
                _autoSaveTimer = Nothing
            End If
            _autoSaveProject = Nothing
            _autoSaveFilePath = Nothing
        End Sub

        ''' <summary>
        ''' Checks if an auto-save recovery file exists and is newer than the given file.
        ''' </summary>
        Public Function CheckForAutoSaveRecovery(filePath As String) As Boolean Implements ISprintFileService.CheckForAutoSaveRecovery
            Dim autoSavePath = filePath & ".autosave"
            If Not File.Exists(autoSavePath) Then
                Return False
            End If

            Dim mainFile = New FileInfo(filePath)
            Dim autoFile = New FileInfo(autoSavePath)
            ' If the main file does not exist, FileInfo reports a fixed earliest timestamp, so any
            ' existing auto-save counts as newer.
            Return autoFile.LastWriteTime > mainFile.LastWriteTime
        End Function

        ''' <summary>
        ''' Loads an auto-saved project from the recovery file.
        ''' </summary>
        Public Function RecoverAutoSave(filePath As String) As SprintProject Implements ISprintFileService.RecoverAutoSave
            Dim autoSavePath = filePath & ".autosave"
            If Not File.Exists(autoSavePath) Then
                Throw New FileNotFoundException("Auto-save file not found.", autoSavePath)
            End If
            Dim json As String = File.ReadAllText(autoSavePath)
            Return DeserializeProject(json)
        End Function

        ''' <summary>
        ''' Dispatcher timer tick handler for auto-save.
        ''' </summary>
        Private Sub OnAutoSaveTick(sender As Object, e As EventArgs)
            ' This guards against a tick that is already queued when StopAutoSave clears the
            ' state.
            If _autoSaveProject Is Nothing OrElse String.IsNullOrEmpty(_autoSaveFilePath) Then
                Return
            End If
            Try
                ' Skip if project hasn't changed since last save
                Dim json As String = SerializeProject(_autoSaveProject)
                Dim autoSavePath = _autoSaveFilePath & ".autosave"
                ' When nothing changed since the last save or load, the stale auto-save is removed
                ' so recovery is not offered for identical content.
                If json = _savedJson Then
                    If File.Exists(autoSavePath) Then
                        File.Delete(autoSavePath)
                    End If
                    Return
                End If
                ' _savedJson is not updated here, so every tick with unsaved changes rewrites this
                ' file and raises AutoSaved again.
                AtomicFile.WriteAllText(autoSavePath, json)
                ' DispatcherTimer ticks on its dispatcher thread, so handlers run on the UI
                ' thread.
                RaiseEvent AutoSaved(Me, EventArgs.Empty)
            Catch ex As Exception
                ' Suppress auto-save disk errors
            End Try
        End Sub

    End Class

End Namespace
