' Edits the settings of the project held by the injected project service through a working copy.
' When a project is already loaded at construction, the bound properties and collections are
' filled from it. The commands change only this copy. SaveCommand writes every value back onto the
' project, marks the service dirty and reloads. Board columns are cloned on each load, so grid
' edits stay local until a save. Definition-of-done and definition-of-ready lists are copied item
' by item in both directions, and saving does nothing while no project is loaded.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
    ''' <summary>
    ''' ViewModel for sprint project settings
    ''' </summary>
    Public Class SprintProjectSettingsViewModel
        Inherits ViewModelBase

        Private ReadOnly _projectService As ISprintProjectService

        ' Project properties
        Private _projectName As String = String.Empty
        Private _projectDescription As String = String.Empty
        Private _methodology As MethodologyTemplate
        ''' <summary>
        ''' These initial values remain when no project is loaded at construction. The rollover,
        ''' tracking, naming and currency fields also keep them when the loaded project has no
        ''' Settings object.
        ''' </summary>
        Private _defaultSprintDuration As Integer = 14
        Private _sprintNamingPattern As String = "Sprint {n}"

        ' Rollover settings
        Private _autoRolloverIncomplete As Boolean
        Private _rolloverResetStatus As Boolean

        ' Board configuration
        Private _boardColumns As ObservableCollection(Of BoardColumn)
        Private _pointScale As PointScale
        Private _definitionOfDone As ObservableCollection(Of String)
        Private _definitionOfReady As ObservableCollection(Of String)
        Private _enableStandUpTracking As Boolean = True
        Private _enableImpedimentTracking As Boolean = True
        Private _enablePairProgramming As Boolean

        ' Project settings
        Private _currency As String = "$"

        ' Commands
        Private _saveCommand As RelayCommand
        Private _addColumnCommand As RelayCommand
        Private _removeColumnCommand As RelayCommand
        Private _addDodItemCommand As RelayCommand
        Private _addDorItemCommand As RelayCommand

        Public Sub New(projectService As ISprintProjectService)
            _projectService = projectService
            ' The three collections are created once here. LoadSettings only clears and refills
            ' them, so a bound view keeps the same instances across loads unless a caller assigns
            ' a new one through the property.
            _boardColumns = New ObservableCollection(Of BoardColumn)()
            _definitionOfDone = New ObservableCollection(Of String)()
            _definitionOfReady = New ObservableCollection(Of String)()

            ' With no project loaded, the field defaults remain; this class does not load later on
            ' its own.
            If _projectService.IsProjectLoaded Then
                LoadSettings()
            End If
        End Sub

#Region "Properties"

        Public Property ProjectName As String
            Get
                Return _projectName
            End Get
            Set(value As String)
                SetProperty(_projectName, value)
            End Set
        End Property

        Public Property ProjectDescription As String
            Get
                Return _projectDescription
            End Get
            Set(value As String)
                SetProperty(_projectDescription, value)
            End Set
        End Property

        Public Property Methodology As MethodologyTemplate
            Get
                Return _methodology
            End Get
            Set(value As MethodologyTemplate)
                SetProperty(_methodology, value)
            End Set
        End Property

        Public Property DefaultSprintDuration As Integer
            Get
                Return _defaultSprintDuration
            End Get
            Set(value As Integer)
                SetProperty(_defaultSprintDuration, value)
            End Set
        End Property

        Public Property SprintNamingPattern As String
            Get
                Return _sprintNamingPattern
            End Get
            Set(value As String)
                SetProperty(_sprintNamingPattern, value)
            End Set
        End Property

        Public Property AutoRolloverIncomplete As Boolean
            Get
                Return _autoRolloverIncomplete
            End Get
            Set(value As Boolean)
                SetProperty(_autoRolloverIncomplete, value)
            End Set
        End Property

        Public Property RolloverResetStatus As Boolean
            Get
                Return _rolloverResetStatus
            End Get
            Set(value As Boolean)
                SetProperty(_rolloverResetStatus, value)
            End Set
        End Property

        Public Property BoardColumns As ObservableCollection(Of BoardColumn)
            Get
                Return _boardColumns
            End Get
            Set(value As ObservableCollection(Of BoardColumn))
                ' Assigning a new collection redirects LoadSettings, AddColumn, RemoveColumn and
                ' SaveSettings to it, since they all work on the field rather than on a captured
                ' instance.
                SetProperty(_boardColumns, value)
            End Set
        End Property

        Public Property PointScale As PointScale
            Get
                Return _pointScale
            End Get
            Set(value As PointScale)
                SetProperty(_pointScale, value)
            End Set
        End Property

        Public Property DefinitionOfDone As ObservableCollection(Of String)
            Get
                Return _definitionOfDone
            End Get
            Set(value As ObservableCollection(Of String))
                ' The add-item command and LoadSettings act on whichever collection the field
                ' holds at the time they run.
                SetProperty(_definitionOfDone, value)
            End Set
        End Property

        Public Property DefinitionOfReady As ObservableCollection(Of String)
            Get
                Return _definitionOfReady
            End Get
            Set(value As ObservableCollection(Of String))
                SetProperty(_definitionOfReady, value)
            End Set
        End Property

        Public Property EnableStandUpTracking As Boolean
            Get
                Return _enableStandUpTracking
            End Get
            Set(value As Boolean)
                SetProperty(_enableStandUpTracking, value)
            End Set
        End Property

        Public Property EnableImpedimentTracking As Boolean
            Get
                Return _enableImpedimentTracking
            End Get
            Set(value As Boolean)
                SetProperty(_enableImpedimentTracking, value)
            End Set
        End Property

        Public Property EnablePairProgramming As Boolean
            Get
                Return _enablePairProgramming
            End Get
            Set(value As Boolean)
                SetProperty(_enablePairProgramming, value)
            End Set
        End Property

        Public Property Currency As String
            Get
                Return _currency
            End Get
            Set(value As String)
                SetProperty(_currency, value)
            End Set
        End Property

#End Region

#Region "Commands"

        Public ReadOnly Property SaveCommand As RelayCommand
            Get
                ' Created on first read and the same instance is returned afterwards; the
                ' no-project case is handled inside SaveSettings rather than here.
                If _saveCommand Is Nothing Then
                    _saveCommand = New RelayCommand(Sub() SaveSettings())
                End If
                Return _saveCommand
            End Get
        End Property

        Public ReadOnly Property AddColumnCommand As RelayCommand
            Get
                If _addColumnCommand Is Nothing Then
                    _addColumnCommand = New RelayCommand(Sub() AddColumn())
                End If
                Return _addColumnCommand
            End Get
        End Property

        Public ReadOnly Property RemoveColumnCommand As RelayCommand
            Get
                If _removeColumnCommand Is Nothing Then
                    ' The second lambda reports the command as executable only for a non-null
                    ' parameter. A parameter that is not a BoardColumn passes that test but is
                    ' then ignored by RemoveColumn.
                    _removeColumnCommand = New RelayCommand(Sub(param) RemoveColumn(param), Function(param) param IsNot Nothing)
                End If
                Return _removeColumnCommand
            End Get
        End Property

        Public ReadOnly Property AddDodItemCommand As RelayCommand
            Get
                If _addDodItemCommand Is Nothing Then
                    ' Each run appends the same placeholder text, so repeated clicks give
                    ' duplicate entries; the command parameter is not used.
                    _addDodItemCommand = New RelayCommand(Sub(param) _
                                                               _definitionOfDone.Add("New criterion"))
                End If
                Return _addDodItemCommand
            End Get
        End Property

        Public ReadOnly Property AddDorItemCommand As RelayCommand
            Get
                If _addDorItemCommand Is Nothing Then
                    _addDorItemCommand = New RelayCommand(Sub(param) _
                                                               _definitionOfReady.Add("New criterion"))
                End If
                Return _addDorItemCommand
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Assigns through the public properties rather than the fields, so each changed value
        ''' raises a notification for bound controls. It needs CurrentProject to be non-null, which
        ''' both callers ensure by checking IsProjectLoaded first. Name is copied as is, while a
        ''' null Description becomes an empty string.
        ''' </summary>
        Private Sub LoadSettings()
            Dim project = _projectService.CurrentProject

            ' Project properties
            ProjectName = project.Name
            ProjectDescription = If(project.Description, String.Empty)
            Methodology = project.Methodology
            DefaultSprintDuration = project.DefaultSprintDuration
            PointScale = project.PointScale

            ' Board configuration: copies, so a grid edit reaches the project only through SaveSettings.
            _boardColumns.Clear()
            If project.BoardColumns IsNot Nothing Then
                For Each column In project.BoardColumns
                    ' Id is copied along with the other values, so a saved column keeps the
                    ' identity of the project column it was cloned from.
                    _boardColumns.Add(New BoardColumn() With {
                        .Id = column.Id, .Name = column.Name, .MappedStatus = column.MappedStatus,
                        .WipLimit = column.WipLimit, .SortOrder = column.SortOrder, .Color = column.Color})
                Next
            End If

            ' The items are strings, so adding the same values gives this view its own list
            ' without any cloning.
            _definitionOfDone.Clear()
            If project.DefinitionOfDone IsNot Nothing Then
                For Each item In project.DefinitionOfDone
                    _definitionOfDone.Add(item)
                Next
            End If

            _definitionOfReady.Clear()
            If project.DefinitionOfReady IsNot Nothing Then
                For Each item In project.DefinitionOfReady
                    _definitionOfReady.Add(item)
                Next
            End If

            ' Settings
            If project.Settings IsNot Nothing Then
                ' Without a Settings object, these seven values are left unchanged rather than
                ' reset, so they keep the field defaults or whatever an earlier load set.
                EnableStandUpTracking = project.Settings.EnableStandUpTracking
                EnableImpedimentTracking = project.Settings.EnableImpedimentTracking
                EnablePairProgramming = project.Settings.EnablePairProgramming
                AutoRolloverIncomplete = project.Settings.AutoRolloverIncomplete
                RolloverResetStatus = project.Settings.RolloverResetStatus
                ' A null pattern or currency falls back to the same values as the field
                ' initializers.
                SprintNamingPattern = If(project.Settings.SprintNamingPattern, "Sprint {n}")
                Currency = If(project.Settings.Currency, "$")
            End If
        End Sub

        ''' <summary>
        ''' Writes every edited value onto the current project object in place. Nothing is written
        ''' to storage in this method; the change is only flagged through MarkDirty.
        ''' </summary>
        Private Sub SaveSettings()
            If Not _projectService.IsProjectLoaded Then Return

            Dim project = _projectService.CurrentProject

            ' Project properties
            project.Name = _projectName
            project.Description = _projectDescription
            project.Methodology = _methodology
            project.DefaultSprintDuration = _defaultSprintDuration
            project.PointScale = _pointScale

            ' Board configuration
            project.BoardColumns = New ObservableCollection(Of BoardColumn)(_boardColumns)
            ' Plain list copies, so later edits to the bound collections do not reach the project.
            project.DefinitionOfDone = New List(Of String)(_definitionOfDone)
            project.DefinitionOfReady = New List(Of String)(_definitionOfReady)

            ' Settings
            If project.Settings Is Nothing Then project.Settings = New SprintProjectSettings()
            ' The Settings object is created on demand just above, so all seven assignments have a
            ' target even for a project that had none.
            project.Settings.EnableStandUpTracking = _enableStandUpTracking
            project.Settings.EnableImpedimentTracking = _enableImpedimentTracking
            project.Settings.EnablePairProgramming = _enablePairProgramming
            project.Settings.AutoRolloverIncomplete = _autoRolloverIncomplete
            project.Settings.RolloverResetStatus = _rolloverResetStatus
            project.Settings.SprintNamingPattern = _sprintNamingPattern
            project.Settings.Currency = _currency

            _projectService.MarkDirty()
            ' The grid gets copies again, so a later edit reaches the project only through another Save.
            LoadSettings()
        End Sub

        Private Sub AddColumn()
            _boardColumns.Add(New BoardColumn() With {
                .Name = "New Column",
                .MappedStatus = SprintItemStatus.ToDo,
                .WipLimit = 0,
                .SortOrder = _boardColumns.Count
            })
        End Sub

        Private Sub RemoveColumn(param As Object)
            Dim column = TryCast(param, BoardColumn)
            ' Remove matches by Equals and does nothing when the column is not in the collection;
            ' the remaining columns keep their SortOrder values unchanged.
            If column IsNot Nothing Then _boardColumns.Remove(column)
        End Sub

#End Region

    End Class
End Namespace
