Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces
Namespace ViewModels
Public Class ImpedimentListViewModel
    Inherits ViewModelBase

    Private ReadOnly _projectService As ISprintProjectService
    Private ReadOnly _dialogService As ISprintDialogService

    ''' <summary>
    ''' Mirrors the project's impediment list and is cleared and refilled in place by RefreshData,
    ''' so the bound collection instance stays the same.
    ''' </summary>
    Private _allImpediments As ObservableCollection(Of Impediment)
    ''' <summary>
    ''' Subset of _allImpediments that passes every active filter, rebuilt in place by ApplyFilters.
    ''' </summary>
    Private _filteredImpediments As ObservableCollection(Of Impediment)
    Private _selectedImpediment As Impediment

    Private _searchText As String = String.Empty
    ''' <summary>
    ''' Each of these three filters is inactive while Nothing; once set, only impediments with a
    ''' matching value are kept.
    ''' </summary>
    Private _filterStatus As ImpedimentStatus? = Nothing
    Private _filterPriority As TaskPriority? = Nothing
    Private _filterSprint As Guid? = Nothing

    Private _openCount As Integer
    Private _averageResolutionDays As Double

    Public Sub New(projectService As ISprintProjectService, dialogService As ISprintDialogService)
        Me._projectService = projectService
        Me._dialogService = dialogService

        _allImpediments = New ObservableCollection(Of Impediment)()
        _filteredImpediments = New ObservableCollection(Of Impediment)()

        ' Either event reloads the list, so outside changes to the project also show up here.
        MyBase.ListenTo(Of ISprintProjectService)(_projectService, "ProjectLoaded",
            Sub(s, e)
                RefreshData()
            End Sub)

        MyBase.ListenTo(Of ISprintProjectService)(_projectService, "DirtyStateChanged",
            Sub(s, e)
                RefreshData()
            End Sub)

        ' Loads data at once, because the project may already be loaded before this view model
        ' exists.
        RefreshData()
    End Sub

    Public Property AllImpediments As ObservableCollection(Of Impediment)
        Get
            Return _allImpediments
        End Get
        Set(value As ObservableCollection(Of Impediment))
            MyBase.SetProperty(_allImpediments, value, "AllImpediments")
        End Set
    End Property

    Public Property FilteredImpediments As ObservableCollection(Of Impediment)
        Get
            Return _filteredImpediments
        End Get
        Set(value As ObservableCollection(Of Impediment))
            MyBase.SetProperty(_filteredImpediments, value, "FilteredImpediments")
        End Set
    End Property

    Public Property SelectedImpediment As Impediment
        Get
            Return _selectedImpediment
        End Get
        Set(value As Impediment)
            MyBase.SetProperty(_selectedImpediment, value, "SelectedImpediment")
        End Set
    End Property

    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' Filters are reapplied only when SetProperty reports that the value actually changed.
            If MyBase.SetProperty(_searchText, value, "SearchText") Then
                ApplyFilters()
            End If
        End Set
    End Property

    Public Property FilterStatus As ImpedimentStatus?
        Get
            Return _filterStatus
        End Get
        Set(value As ImpedimentStatus?)
            If MyBase.SetProperty(_filterStatus, value, "FilterStatus") Then
                ApplyFilters()
            End If
        End Set
    End Property

    Public Property FilterPriority As TaskPriority?
        Get
            Return _filterPriority
        End Get
        Set(value As TaskPriority?)
            If MyBase.SetProperty(_filterPriority, value, "FilterPriority") Then
                ApplyFilters()
            End If
        End Set
    End Property

    Public Property FilterSprint As Guid?
        Get
            Return _filterSprint
        End Get
        Set(value As Guid?)
            If MyBase.SetProperty(_filterSprint, value, "FilterSprint") Then
                ApplyFilters()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Counts impediments whose status is Open, InProgress or Escalated, as computed in
    ''' RefreshData.
    ''' </summary>
    Public Property OpenCount As Integer
        Get
            Return _openCount
        End Get
        Set(value As Integer)
            MyBase.SetProperty(_openCount, value, "OpenCount")
        End Set
    End Property

    ''' <summary>
    ''' Mean days from raised to resolved over resolved impediments with a resolved date, or 0 when
    ''' there are none.
    ''' </summary>
    Public Property AverageResolutionDays As Double
        Get
            Return _averageResolutionDays
        End Get
        Set(value As Double)
            MyBase.SetProperty(_averageResolutionDays, value, "AverageResolutionDays")
        End Set
    End Property

    Private _addImpedimentCommand As RelayCommand
    Private _editImpedimentCommand As RelayCommand
    Private _deleteImpedimentCommand As RelayCommand
    Private _resolveImpedimentCommand As RelayCommand
    Private _escalateImpedimentCommand As RelayCommand

    Public ReadOnly Property AddImpedimentCommand As RelayCommand
        Get
            ' Each command is created on first access and then reused; Add is enabled only while a
            ' project is loaded.
            If _addImpedimentCommand Is Nothing Then
                _addImpedimentCommand = New RelayCommand(
                    Sub(param) OnAddImpediment(),
                    Function(param) _projectService.IsProjectLoaded)
            End If
            Return _addImpedimentCommand
        End Get
    End Property

    Public ReadOnly Property EditImpedimentCommand As RelayCommand
        Get
            If _editImpedimentCommand Is Nothing Then
                ' The command parameter is the impediment to act on, so the command is disabled
                ' when no parameter is given.
                _editImpedimentCommand = New RelayCommand(
                    Sub(param) OnEditImpediment(param),
                    Function(param) param IsNot Nothing)
            End If
            Return _editImpedimentCommand
        End Get
    End Property

    Public ReadOnly Property DeleteImpedimentCommand As RelayCommand
        Get
            If _deleteImpedimentCommand Is Nothing Then
                _deleteImpedimentCommand = New RelayCommand(
                    Sub(param) OnDeleteImpediment(param),
                    Function(param) param IsNot Nothing)
            End If
            Return _deleteImpedimentCommand
        End Get
    End Property

    Public ReadOnly Property ResolveImpedimentCommand As RelayCommand
        Get
            If _resolveImpedimentCommand Is Nothing Then
                _resolveImpedimentCommand = New RelayCommand(
                    Sub(param) OnResolveImpediment(param),
                    Function(param) param IsNot Nothing)
            End If
            Return _resolveImpedimentCommand
        End Get
    End Property

    Public ReadOnly Property EscalateImpedimentCommand As RelayCommand
        Get
            If _escalateImpedimentCommand Is Nothing Then
                _escalateImpedimentCommand = New RelayCommand(
                    Sub(param) OnEscalateImpediment(param),
                    Function(param) param IsNot Nothing)
            End If
            Return _escalateImpedimentCommand
        End Get
    End Property


    Private Sub OnAddImpediment()
        Dim newImpediment = New Impediment()

        ' The new impediment is pre-assigned to the active sprint when there is one; otherwise its
        ' SprintId is left as the constructor set it.
        If _projectService.ActiveSprint IsNot Nothing Then
            newImpediment.SprintId = _projectService.ActiveSprint.Id
        End If
        ' The impediment joins the project only when the editor returns True; otherwise it is
        ' discarded.
        If _dialogService.ShowImpedimentEditor(newImpediment, _projectService.CurrentProject) Then
            _projectService.CurrentProject.Impediments.Add(newImpediment)
            _projectService.MarkDirty()
            RefreshData()
        End If
    End Sub

    Private Sub OnEditImpediment(param As Object)
        Dim impediment As Impediment = TryCast(param, Impediment)
        If impediment IsNot Nothing Then
            ' The instance passed in is the one already held in the project, so a True result
            ' needs no re-add, only a dirty mark and a reload.
            If _dialogService.ShowImpedimentEditor(impediment, _projectService.CurrentProject) Then
                _projectService.MarkDirty()
                RefreshData()
            End If
        End If
    End Sub

    Private Sub OnDeleteImpediment(param As Object)
        Dim impediment As Impediment = TryCast(param, Impediment)
        If impediment IsNot Nothing Then
            Dim confirmed = _dialogService.ShowConfirmation("Delete Impediment",
                $"Delete impediment '{impediment.Title}'?")
            ' Backlog items are detached before removal, so none keeps a link to an impediment
            ' that no longer exists.
            If confirmed Then
                ' Unlink any backlog items
                For Each backlogItem In _projectService.CurrentProject.Backlog.
                    Where(Function(b) b.LinkedImpedimentId.HasValue AndAlso b.LinkedImpedimentId.Value = impediment.Id)
                    backlogItem.LinkedImpedimentId = Nothing
                    If backlogItem.Status = SprintItemStatus.Blocked Then
                        backlogItem.Status = SprintItemStatus.ToDo
                        backlogItem.BlockedReason = String.Empty
                    End If
                Next
                _projectService.CurrentProject.Impediments.Remove(impediment)
                _projectService.MarkDirty()
                RefreshData()
            End If
        End If
    End Sub

    Private Sub OnResolveImpediment(param As Object)
        Dim impediment As Impediment = TryCast(param, Impediment)
        If impediment IsNot Nothing Then
            ' Resolving stamps today's date, which GetAgingDays and the resolution average read
            ' later.
            impediment.Status = ImpedimentStatus.Resolved
            impediment.ResolvedDate = DateTime.Today

            ' Unblock linked backlog items
            For Each backlogItem In _projectService.CurrentProject.Backlog.
                Where(Function(b) b.LinkedImpedimentId.HasValue AndAlso b.LinkedImpedimentId.Value = impediment.Id)
                If backlogItem.Status = SprintItemStatus.Blocked Then
                    backlogItem.Status = SprintItemStatus.ToDo
                    backlogItem.BlockedReason = String.Empty
                End If
            Next

            _projectService.MarkDirty()
            RefreshData()
        End If
    End Sub

    Private Sub OnEscalateImpediment(param As Object)
        Dim impediment As Impediment = TryCast(param, Impediment)
        If impediment IsNot Nothing Then
            ' Only the status changes; linked backlog items stay as they are.
            impediment.Status = ImpedimentStatus.Escalated
            _projectService.MarkDirty()
            RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Counts days from RaisedDate to ResolvedDate for resolved impediments, or to today for all
    ''' others. CInt rounds the fractional day count half to even, so 2.5 days gives 2 and 3.5 gives
    ''' 4.
    ''' </summary>
    Public Function GetAgingDays(imp As Impediment) As Integer
        If imp.Status = ImpedimentStatus.Resolved AndAlso imp.ResolvedDate.HasValue Then
            Return CInt((imp.ResolvedDate.Value - imp.RaisedDate).TotalDays)
        End If
        Return CInt((DateTime.Today - imp.RaisedDate).TotalDays)
    End Function


    Private Sub RefreshData()
        ' Both lists are emptied first, so when no project is loaded they stay empty and
        ' ApplyFilters is not run.
        _allImpediments.Clear()
        _filteredImpediments.Clear()

        If _projectService.IsProjectLoaded Then
            For Each impediment In _projectService.CurrentProject.Impediments
                _allImpediments.Add(impediment)
            Next

            ' Count open
            OpenCount = _allImpediments.Where(Function(i) i.Status = ImpedimentStatus.Open OrElse
                                                          i.Status = ImpedimentStatus.InProgress OrElse
                                                          i.Status = ImpedimentStatus.Escalated).Count()

            ' Average resolution days
            Dim resolved = _allImpediments.Where(Function(i) i.Status = ImpedimentStatus.Resolved AndAlso
                                                            i.ResolvedDate.HasValue).ToList()
            If resolved.Count > 0 Then
                ' For example, impediments resolved 3 and 5 days after being raised give an
                ' average of 4.0.
                AverageResolutionDays = resolved.Average(Function(i) (i.ResolvedDate.Value - i.RaisedDate).TotalDays)
            Else
                AverageResolutionDays = 0
            End If

            ' Filters run last, after AllImpediments has been repopulated from the project.
            ApplyFilters()
        End If
    End Sub

    ''' <summary>
    ''' An impediment is kept only if it passes every active condition; each failed check sets
    ''' include to False and nothing resets it.
    ''' </summary>
    Private Sub ApplyFilters()
        _filteredImpediments.Clear()

        For Each imp In _allImpediments
            Dim include = True

            ' The search is case-insensitive and matches when the text occurs in either the title
            ' or the description; blank or whitespace-only text disables it.
            If Not String.IsNullOrWhiteSpace(_searchText) Then
                If imp.Title.IndexOf(_searchText, StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                   imp.Description.IndexOf(_searchText, StringComparison.OrdinalIgnoreCase) < 0 Then
                    include = False
                End If
            End If

            If _filterStatus.HasValue AndAlso imp.Status <> _filterStatus.Value Then include = False
            If _filterPriority.HasValue AndAlso imp.Priority <> _filterPriority.Value Then include = False
            ' With a sprint filter set, impediments that have no SprintId are always excluded.
            If _filterSprint.HasValue Then
                If Not imp.SprintId.HasValue OrElse imp.SprintId.Value <> _filterSprint.Value Then include = False
            End If

            If include Then
                _filteredImpediments.Add(imp)
            End If
        Next
    End Sub
End Class
End Namespace
