' Shows a review of one completed sprint of the loaded project. RefreshSprints lists the project's
' completed sprints with the newest end date first and selects one. Each change of SelectedSprint
' runs LoadReviewData, which fills in the done items and the notes from that sprint's
' retrospective. The list refreshes at construction and again whenever the service raises
' ProjectLoaded. Edited notes stay in ReviewNotes until SaveReviewNotesCommand stores them, and
' choosing another sprint before saving reloads the notes and discards the unsaved text.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services.Interfaces

Namespace ViewModels
    ''' <summary>
    ''' ViewModel for sprint review
    ''' </summary>
    Public Class SprintReviewViewModel
        Inherits ViewModelBase

        Private ReadOnly _projectService As ISprintProjectService
        Private _allSprints As ObservableCollection(Of Sprint)
        Private _selectedSprint As Sprint
        Private _completedItems As ObservableCollection(Of BacklogItem)
        Private _reviewNotes As String = String.Empty
        Private _saveReviewNotesCommand As RelayCommand

        Public Sub New(projectService As ISprintProjectService)
            _projectService = projectService
            _allSprints = New ObservableCollection(Of Sprint)()
            _completedItems = New ObservableCollection(Of BacklogItem)()

            ' Subscribed before the first refresh, so a project loaded later repopulates the list
            ' through the same path as the initial load.
            ListenTo(_projectService, "ProjectLoaded",
                     Sub(s, e)
                         RefreshSprints()
                     End Sub)

            If _projectService.IsProjectLoaded Then
                RefreshSprints()
            End If
        End Sub

#Region "Properties"

        Public Property AllSprints As ObservableCollection(Of Sprint)
            Get
                Return _allSprints
            End Get
            Set(value As ObservableCollection(Of Sprint))
                SetProperty(_allSprints, value)
            End Set
        End Property

        Public Property SelectedSprint As Sprint
            Get
                Return _selectedSprint
            End Get
            Set(value As Sprint)
                ' Only a real change reloads, so assigning the sprint that is already selected
                ' keeps any typed notes.
                If SetProperty(_selectedSprint, value) Then
                    LoadReviewData()
                End If
            End Set
        End Property

        Public Property CompletedItems As ObservableCollection(Of BacklogItem)
            Get
                Return _completedItems
            End Get
            Set(value As ObservableCollection(Of BacklogItem))
                SetProperty(_completedItems, value)
            End Set
        End Property

        Public Property ReviewNotes As String
            Get
                Return _reviewNotes
            End Get
            Set(value As String)
                SetProperty(_reviewNotes, value)
            End Set
        End Property

        ''' <summary>
        ''' These three header values have no backing field; LoadReviewData raises their change
        ''' notices on both of its paths.
        ''' </summary>
        Public ReadOnly Property SprintName As String
            Get
                Return If(_selectedSprint Is Nothing, String.Empty, _selectedSprint.Name)
            End Get
        End Property

        Public ReadOnly Property SprintVelocity As Integer
            Get
                Return If(_selectedSprint Is Nothing, 0, _selectedSprint.CompletedPoints)
            End Get
        End Property

        Public ReadOnly Property SprintCommitted As Integer
            Get
                Return If(_selectedSprint Is Nothing, 0, _selectedSprint.CommittedPoints)
            End Get
        End Property

#End Region

#Region "Commands"

        Public ReadOnly Property SaveReviewNotesCommand As RelayCommand
            Get
                If _saveReviewNotesCommand Is Nothing Then
                    _saveReviewNotesCommand = New RelayCommand(Sub() SaveReviewNotes())
                End If
                Return _saveReviewNotesCommand
            End Get
        End Property

#End Region

#Region "Methods"

        Private Sub RefreshSprints()
            ' The list is cleared even when no project is loaded, but the selection is then left
            ' as it was.
            _allSprints.Clear()
            If _projectService.IsProjectLoaded Then
                ' Sorting by EndDate descending puts the latest finished sprint first, which the
                ' default selection below relies on.
                For Each s In _projectService.CurrentProject.Sprints.Where(Function(sp) sp.Status = SprintStatus.Completed).OrderByDescending(Function(sp) sp.EndDate)
                    _allSprints.Add(s)
                Next
                ' A selection is kept only while it is still listed, so a sprint of a project
                ' loaded before is dropped.
                If _selectedSprint IsNot Nothing AndAlso Not _allSprints.Contains(_selectedSprint) Then SelectedSprint = Nothing

                ' Select the most recent completed sprint
                If _selectedSprint Is Nothing AndAlso _allSprints.Count > 0 Then
                    ' When the old selection was dropped just above, LoadReviewData runs twice:
                    ' once for Nothing and once for this sprint.
                    SelectedSprint = _allSprints.First()
                End If
            End If
        End Sub

        Private Sub LoadReviewData()
            ' Items are matched by a nullable SprintId equal to the sprint's Id and by status Done
            ' only, so items left unfinished in the sprint are not listed.
            _completedItems.Clear()

            ' On this path the notes are emptied and the computed header values are refreshed.
            If _selectedSprint Is Nothing OrElse Not _projectService.IsProjectLoaded Then
                ReviewNotes = String.Empty
                OnPropertyChanged(NameOf(SprintName))
                OnPropertyChanged(NameOf(SprintVelocity))
                OnPropertyChanged(NameOf(SprintCommitted))
                Return
            End If

            ' Load completed backlog items for this sprint
            For Each item In _projectService.CurrentProject.Backlog.Where(
                Function(b) b.SprintId.HasValue AndAlso b.SprintId.Value = _selectedSprint.Id AndAlso
                            b.Status = SprintItemStatus.Done)
                _completedItems.Add(item)
            Next

            ' Load retrospective notes
            Dim retro = _projectService.CurrentProject.Retrospectives.FirstOrDefault(Function(r) r.SprintId = _selectedSprint.Id)
            ' FirstOrDefault takes the first retrospective with this SprintId if several exist;
            ' when none exists, the notes are emptied.
            If retro IsNot Nothing Then
                ReviewNotes = If(retro.Notes, String.Empty)
            Else
                ReviewNotes = String.Empty
            End If

            OnPropertyChanged(NameOf(SprintName))
            OnPropertyChanged(NameOf(SprintVelocity))
            OnPropertyChanged(NameOf(SprintCommitted))
        End Sub

        ''' <summary>
        ''' Finds the retrospective the same way LoadReviewData does, by SprintId, so a reload of
        ''' this sprint shows the saved text.
        ''' </summary>
        Private Sub SaveReviewNotes()
            If _selectedSprint Is Nothing OrElse Not _projectService.IsProjectLoaded Then Return

            Dim retro = _projectService.CurrentProject.Retrospectives.FirstOrDefault(Function(r) r.SprintId = _selectedSprint.Id)
            If retro Is Nothing Then
                ' A retrospective created here is dated with today's date, not with the sprint's
                ' own dates.
                retro = New SprintRetrospective() With {
                    .SprintId = _selectedSprint.Id,
                    .Date = Date.Today
                }
                _projectService.CurrentProject.Retrospectives.Add(retro)
            End If

            retro.Notes = _reviewNotes
            _projectService.MarkDirty()
        End Sub

#End Region

    End Class
End Namespace
