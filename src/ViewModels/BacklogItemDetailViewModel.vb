' Holds an editable copy of one backlog item for a detail dialog and writes it back only when
' ApplyToItem runs. The constructor copies every scalar field into private fields. It rebuilds
' acceptance criteria and sub-tasks as new objects in new observable collections, so toggles and
' edits made in the dialog never reach the model before ApplyToItem. The commands change only
' those local collections. ApplyToItem validates first, then moves the item's Id between the
' project's sprint ItemIds lists, and then copies fields and collections onto the model. The
' project supplies the point scale, team, epics and sprints, and ApplyToItem also changes the
' project's sprint ItemIds lists.
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Models
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports System.Collections.ObjectModel

Namespace ViewModels

    ''' <summary>
    ''' ViewModel for the backlog item detail dialog.
    ''' Wraps a BacklogItem for editing, with acceptance criteria management,
    ''' sub-task management and available values binding.
    ''' </summary>
    Public Class BacklogItemDetailViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Read by BuildAvailablePointValues and the Available* properties. ApplyToItem reads its
        ''' Sprints for validation and also changes each sprint's ItemIds list.
        ''' </summary>
        Private ReadOnly _project As SprintProject

        ' Underlying model being edited
        Private _item As BacklogItem

        ' === Editable fields (mirror of BacklogItem) ===
        Private _title As String
        Private _description As String
        Private _itemType As BacklogItemType
        Private _status As SprintItemStatus
        Private _priority As TaskPriority
        ''' <summary>
        ''' Nothing means no value was entered. ApplyToItem rejects only negative numbers, so zero
        ''' is accepted for points and hours.
        ''' </summary>
        Private _storyPoints As Integer?
        Private _businessValue As Integer?
        Private _epicId As Guid?
        Private _sprintId As Guid?
        Private _assigneeId As Guid?
        Private _pairAssigneeId As Guid?
        Private _dueDate As Date?
        Private _estimatedHours As Double?
        Private _actualHours As Double?
        Private _blockedReason As String
        Private _color As String
        Private _sortOrder As Integer

        ' === Acceptance Criteria ===
        Private _acceptanceCriteria As ObservableCollection(Of AcceptanceCriterion)

        ' === SubTasks ===
        Private _subTasks As ObservableCollection(Of SubTask)

        ''' <summary>
        ''' Creates the detail dialog view model for one sprint work item.
        ''' </summary>
        ''' <param name="item">The backlog item to display and edit.</param>
        ''' <param name="project">The project containing valid epics and sprints for assignment.</param>
        Public Sub New(item As BacklogItem, project As SprintProject)
            ' The original model is kept by reference. Only ApplyToItem writes to it; the metadata
            ' properties read it directly.
            Me._item = item
            Me._project = project

            ' Copy values from the model for editing
            Me._title = If(item.Title, String.Empty)
            ' A Nothing in the model becomes an empty string here. ApplyToItem then writes that
            ' empty string back, so a model that had Nothing ends up with an empty string after
            ' saving.
            Me._description = If(item.Description, String.Empty)
            Me._itemType = item.ItemType
            Me._status = item.Status
            Me._priority = item.Priority
            Me._storyPoints = item.StoryPoints
            Me._businessValue = item.BusinessValue
            Me._epicId = item.EpicId
            Me._sprintId = item.SprintId
            Me._assigneeId = item.AssigneeId
            Me._pairAssigneeId = item.PairAssigneeId
            Me._dueDate = item.DueDate
            Me._estimatedHours = item.EstimatedHours
            Me._actualHours = item.ActualHours
            Me._blockedReason = If(item.BlockedReason, String.Empty)
            Me._color = If(item.Color, String.Empty)
            Me._sortOrder = item.SortOrder

            ' Copy acceptance criteria
            Me._acceptanceCriteria = New ObservableCollection(Of AcceptanceCriterion)(
                item.AcceptanceCriteria.Select(Function(c) New AcceptanceCriterion() With {
                    .Id = c.Id, .Description = c.Description, .IsMet = c.IsMet, .SortOrder = c.SortOrder}))

            ' Copy sub-tasks
            Me._subTasks = New ObservableCollection(Of SubTask)(
                item.SubTasks.Select(Function(s) New SubTask() With {
                    .Id = s.Id, .Title = s.Title, .IsCompleted = s.IsCompleted, .SortOrder = s.SortOrder}))

            ' Cache available point scale values.
            BuildAvailablePointValues()
        End Sub

        ''' <summary>
        ''' Returns the original model, not the edited values. Its fields stay unchanged until
        ''' ApplyToItem copies the edits in.
        ''' </summary>
        Public ReadOnly Property BacklogItem As BacklogItem
            Get
                Return Me._item
            End Get
        End Property

        ' === Public editable properties ===

        Public Property Title As String
            Get
                Return Me._title
            End Get
            Set(value As String)
                ' Blank or whitespace titles are accepted here. Only ApplyToItem rejects them.
                SetProperty(Me._title, value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return Me._description
            End Get
            Set(value As String)
                SetProperty(Me._description, value)
            End Set
        End Property

        Public Property ItemType As BacklogItemType
            Get
                Return Me._itemType
            End Get
            Set(value As BacklogItemType)
                SetProperty(Me._itemType, value)
            End Set
        End Property

        ''' <summary>
        ''' The chosen status also decides StartedDate and CompletedDate when ApplyToItem runs.
        ''' </summary>
        Public Property Status As SprintItemStatus
            Get
                Return Me._status
            End Get
            Set(value As SprintItemStatus)
                SetProperty(Me._status, value)
            End Set
        End Property

        Public Property Priority As TaskPriority
            Get
                Return Me._priority
            End Get
            Set(value As TaskPriority)
                SetProperty(Me._priority, value)
            End Set
        End Property

        ''' <summary>
        ''' Any integer is stored, even one that is not in AvailablePointValues. Negative values are
        ''' rejected only later, by ApplyToItem.
        ''' </summary>
        Public Property StoryPoints As Integer?
            Get
                Return Me._storyPoints
            End Get
            Set(value As Integer?)
                SetProperty(Me._storyPoints, value)
            End Set
        End Property

        Public Property BusinessValue As Integer?
            Get
                Return Me._businessValue
            End Get
            Set(value As Integer?)
                SetProperty(Me._businessValue, value)
            End Set
        End Property

        Public Property EpicId As Guid?
            Get
                Return Me._epicId
            End Get
            Set(value As Guid?)
                SetProperty(Me._epicId, value)
            End Set
        End Property

        ''' <summary>
        ''' Changing this only changes the copy. The move between sprint ItemIds lists and the check
        ''' on the sprint's status happen in ApplyToItem.
        ''' </summary>
        Public Property SprintId As Guid?
            Get
                Return Me._sprintId
            End Get
            Set(value As Guid?)
                SetProperty(Me._sprintId, value)
            End Set
        End Property

        Public Property AssigneeId As Guid?
            Get
                Return Me._assigneeId
            End Get
            Set(value As Guid?)
                SetProperty(Me._assigneeId, value)
            End Set
        End Property

        Public Property PairAssigneeId As Guid?
            Get
                Return Me._pairAssigneeId
            End Get
            Set(value As Guid?)
                SetProperty(Me._pairAssigneeId, value)
            End Set
        End Property

        Public Property DueDate As Date?
            Get
                Return Me._dueDate
            End Get
            Set(value As Date?)
                SetProperty(Me._dueDate, value)
            End Set
        End Property

        ''' <summary>
        ''' Negative hours are stored here and rejected only when ApplyToItem runs, as with
        ''' ActualHours.
        ''' </summary>
        Public Property EstimatedHours As Double?
            Get
                Return Me._estimatedHours
            End Get
            Set(value As Double?)
                SetProperty(Me._estimatedHours, value)
            End Set
        End Property

        Public Property ActualHours As Double?
            Get
                Return Me._actualHours
            End Get
            Set(value As Double?)
                SetProperty(Me._actualHours, value)
            End Set
        End Property

        Public Property BlockedReason As String
            Get
                Return Me._blockedReason
            End Get
            Set(value As String)
                SetProperty(Me._blockedReason, value)
            End Set
        End Property

        Public Property Color As String
            Get
                Return Me._color
            End Get
            Set(value As String)
                SetProperty(Me._color, value)
            End Set
        End Property

        Public Property SortOrder As Integer
            Get
                Return Me._sortOrder
            End Get
            Set(value As Integer)
                SetProperty(Me._sortOrder, value)
            End Set
        End Property

        ' === Acceptance Criteria ===

        Public Property AcceptanceCriteria As ObservableCollection(Of AcceptanceCriterion)
            Get
                Return Me._acceptanceCriteria
            End Get
            Set(value As ObservableCollection(Of AcceptanceCriterion))
                ' A collection assigned here replaces the constructor's copy, and ApplyToItem then
                ' copies whatever this collection holds into the model.
                SetProperty(Me._acceptanceCriteria, value)
            End Set
        End Property

        ''' <summary>
        ''' Adds a new empty criterion to the in-memory acceptance criteria list.
        ''' </summary>
        Private _addCriterionCommand As RelayCommand
        Public ReadOnly Property AddCriterionCommand As RelayCommand
            Get
                If Me._addCriterionCommand Is Nothing Then
                    ' The command is built on first read and the same instance is reused on later
                    ' reads. Nothing is passed as the can-execute delegate, and the parameter is
                    ' ignored.
                    Me._addCriterionCommand = New RelayCommand(Sub(param) AddCriterion(), Nothing)
                End If
                Return Me._addCriterionCommand
            End Get
        End Property

        ''' <summary>
        ''' Removes an acceptance criterion.
        ''' </summary>
        Private _removeCriterionCommand As RelayCommand
        Public ReadOnly Property RemoveCriterionCommand As RelayCommand
            Get
                If Me._removeCriterionCommand Is Nothing Then
                    ' The can-execute check only rejects a null parameter. RemoveCriterion still
                    ' uses TryCast, so an object that is not a criterion does nothing.
                    Me._removeCriterionCommand = New RelayCommand(Sub(param) RemoveCriterion(param), Function(param) param IsNot Nothing)
                End If
                Return Me._removeCriterionCommand
            End Get
        End Property

        ''' <summary>
        ''' Toggles whether an acceptance criterion is met.
        ''' </summary>
        Private _toggleCriterionCommand As RelayCommand
        Public ReadOnly Property ToggleCriterionCommand As RelayCommand
            Get
                If Me._toggleCriterionCommand Is Nothing Then
                    Me._toggleCriterionCommand = New RelayCommand(Sub(param) ToggleCriterion(param), Function(param) param IsNot Nothing)
                End If
                Return Me._toggleCriterionCommand
            End Get
        End Property

        Private Sub AddCriterion()
            ' SortOrder comes from Count before the add. With three criteria, the new one gets 3.
            ' No Id is assigned here, so it keeps whatever the AcceptanceCriterion constructor
            ' gives it.
            Me._acceptanceCriteria.Add(New AcceptanceCriterion() With {
                .Description = "New criterion",
                .SortOrder = Me._acceptanceCriteria.Count
            })
        End Sub

        Private Sub RemoveCriterion(param As Object)
            Dim criterion = TryCast(param, AcceptanceCriterion)
            If criterion IsNot Nothing Then
                ' The remaining criteria keep their SortOrder values. After removing the middle
                ' one of 0, 1, 2, the list holds 0 and 2, and a following add uses Count, which is
                ' 2.
                Me._acceptanceCriteria.Remove(criterion)
            End If
        End Sub

        Private Sub ToggleCriterion(param As Object)
            Dim criterion = TryCast(param, AcceptanceCriterion)
            If criterion IsNot Nothing Then
                ' Flips the flag on the cloned object in this view model's list, so the model's
                ' criterion does not change before ApplyToItem.
                criterion.IsMet = Not criterion.IsMet
            End If
        End Sub

        ' === SubTasks ===

        Public Property SubTasks As ObservableCollection(Of SubTask)
            Get
                Return Me._subTasks
            End Get
            Set(value As ObservableCollection(Of SubTask))
                SetProperty(Me._subTasks, value)
            End Set
        End Property

        ''' <summary>
        ''' Adds a new empty sub-task to the in-memory sub-task list.
        ''' </summary>
        Private _addSubTaskCommand As RelayCommand
        Public ReadOnly Property AddSubTaskCommand As RelayCommand
            Get
                If Me._addSubTaskCommand Is Nothing Then
                    Me._addSubTaskCommand = New RelayCommand(Sub(param) AddSubTask(), Nothing)
                End If
                Return Me._addSubTaskCommand
            End Get
        End Property

        ''' <summary>
        ''' Removes a sub-task.
        ''' </summary>
        Private _removeSubTaskCommand As RelayCommand
        Public ReadOnly Property RemoveSubTaskCommand As RelayCommand
            Get
                If Me._removeSubTaskCommand Is Nothing Then
                    Me._removeSubTaskCommand = New RelayCommand(Sub(param) RemoveSubTask(param), Function(param) param IsNot Nothing)
                End If
                Return Me._removeSubTaskCommand
            End Get
        End Property

        ''' <summary>
        ''' Toggles whether a sub-task is completed.
        ''' </summary>
        Private _toggleSubTaskCommand As RelayCommand
        Public ReadOnly Property ToggleSubTaskCommand As RelayCommand
            Get
                If Me._toggleSubTaskCommand Is Nothing Then
                    Me._toggleSubTaskCommand = New RelayCommand(Sub(param) ToggleSubTask(param), Function(param) param IsNot Nothing)
                End If
                Return Me._toggleSubTaskCommand
            End Get
        End Property

        ''' <summary>
        ''' New sub-tasks start not completed, so the progress share drops. With 1 of 2 done (50),
        ''' adding one gives 1 of 3, about 33.3.
        ''' </summary>
        Private Sub AddSubTask()
            Me._subTasks.Add(New SubTask() With {
                .Title = "New sub-task",
                .SortOrder = Me._subTasks.Count
            })
            ' SubTaskProgress is a computed property with no backing field, so each change to the
            ' sub-task list must raise this notification by hand.
            OnPropertyChanged(NameOf(SubTaskProgress))
        End Sub

        Private Sub RemoveSubTask(param As Object)
            Dim subTask = TryCast(param, SubTask)
            If subTask IsNot Nothing Then
                Me._subTasks.Remove(subTask)
                ' Removing a sub-task changes the denominator, and the numerator too if the
                ' removed one was completed.
                OnPropertyChanged(NameOf(SubTaskProgress))
            End If
        End Sub

        Private Sub ToggleSubTask(param As Object)
            Dim subTask = TryCast(param, SubTask)
            If subTask IsNot Nothing Then
                ' Only the completed count changes. Toggling one of 4 sub-tasks moves progress by
                ' 25.
                subTask.IsCompleted = Not subTask.IsCompleted
                OnPropertyChanged(NameOf(SubTaskProgress))
            End If
        End Sub

        ' === Available values for comboboxes ===

        Private _availablePointValues As List(Of Integer)
        ''' <summary>
        ''' Filled once by the constructor. A later change to the project's point scale is not
        ''' reflected here.
        ''' </summary>
        Public ReadOnly Property AvailablePointValues As List(Of Integer)
            Get
                Return Me._availablePointValues
            End Get
        End Property

        ''' <summary>
        ''' Sets the story points from a selected scale value.
        ''' </summary>
        Private _setStoryPointsCommand As RelayCommand
        Public ReadOnly Property SetStoryPointsCommand As RelayCommand
            Get
                If Me._setStoryPointsCommand Is Nothing Then
                    Me._setStoryPointsCommand = New RelayCommand(Sub(param)
                                                                     If param IsNot Nothing Then
                                                                         ' CInt converts the command parameter using Visual
                                                                         ' Basic rules, so a numeric string such as "5" works
                                                                         ' and a non-numeric one throws InvalidCastException.
                                                                         ' The value is not checked against
                                                                         ' AvailablePointValues.
                                                                         Me.StoryPoints = CInt(param)
                                                                     End If
                                                                 End Sub, Nothing)
                End If
                Return Me._setStoryPointsCommand
            End Get
        End Property

        ''' <summary>
        ''' Builds the list of point values for the project's point scale.
        ''' </summary>
        Private Sub BuildAvailablePointValues()
            ' Every case assigns a new list, so the field is never left Nothing after the
            ' constructor.
            Select Case Me._project.PointScale
                Case PointScale.Fibonacci
                    Me._availablePointValues = New List(Of Integer) From {0, 1, 2, 3, 5, 8, 13, 21, 34}
                Case PointScale.Linear
                    ' Range(1, 10) yields 1 through 10, so this scale has no zero, unlike the
                    ' Fibonacci list.
                    Me._availablePointValues = Enumerable.Range(1, 10).ToList()
                Case PointScale.TShirt
                    Me._availablePointValues = New List(Of Integer) From {1, 2, 3, 5, 8, 13}
                Case PointScale.Powers
                    Me._availablePointValues = New List(Of Integer) From {1, 2, 4, 8, 16, 32}
                Case Else
                    ' Any scale value not matched above uses the project's custom values. ToList
                    ' makes a separate copy, so later edits to the project's list do not show
                    ' here.
                    If Me._project.CustomPointValues IsNot Nothing AndAlso Me._project.CustomPointValues.Count > 0 Then
                        Me._availablePointValues = Me._project.CustomPointValues.ToList()
                    Else
                        ' With no custom values, or an empty list, this falls back to the same
                        ' list as the Fibonacci case.
                        Me._availablePointValues = New List(Of Integer) From {0, 1, 2, 3, 5, 8, 13, 21, 34}
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Exposes the project team so a user can be assigned to this item.
        ''' </summary>
        Public ReadOnly Property AvailableTeamMembers As ObservableCollection(Of TeamMember)
            Get
                ' Returns the project's own collection, not a copy. Changes made to it show up in
                ' the dialog, and changes made through the dialog reach the project.
                Return Me._project.TeamMembers
            End Get
        End Property

        ''' <summary>
        ''' Shows the epics available when categorizing this item.
        ''' </summary>
        Public ReadOnly Property AvailableEpics As ObservableCollection(Of Epic)
            Get
                Return Me._project.Epics
            End Get
        End Property

        ''' <summary>
        ''' Shows the sprints available when scheduling this item.
        ''' </summary>
        Public ReadOnly Property AvailableSprints As ObservableCollection(Of Sprint)
            Get
                Return Me._project.Sprints
            End Get
        End Property

        ' === Read-only metadata ===

        Public ReadOnly Property CreatedDate As Date
            Get
                ' These metadata values are read straight from the model. A StartedDate or
                ' CompletedDate set by ApplyToItem shows only on the next read, because no change
                ' notification is raised for them.
                Return Me._item.CreatedDate
            End Get
        End Property

        Public ReadOnly Property StartedDate As Date?
            Get
                Return Me._item.StartedDate
            End Get
        End Property

        Public ReadOnly Property CompletedDate As Date?
            Get
                Return Me._item.CompletedDate
            End Get
        End Property

        Public ReadOnly Property RolloverCount As Integer
            Get
                Return Me._item.RolloverCount
            End Get
        End Property

        Public ReadOnly Property OriginalSprintId As Guid?
            Get
                Return Me._item.OriginalSprintId
            End Get
        End Property

        ' === Sub-task progress (computed) ===

        Public ReadOnly Property SubTaskProgress As Double
            Get
                ' No sub-tasks gives 0, which also avoids dividing by zero.
                If Me._subTasks Is Nothing OrElse Me._subTasks.Count = 0 Then Return 0.0
                ' The result is a percentage. With 3 of 4 sub-tasks completed, this gives 3 / 4 *
                ' 100 = 75.
                Return CDbl(Me._subTasks.Where(Function(s) s.IsCompleted).Count()) / CDbl(Me._subTasks.Count) * 100.0
            End Get
        End Property

        ' === Dialog result ===

        Private _dialogResult As Boolean

        ''' <summary>
        ''' Only stored and raised here. Nothing else in this class reads it.
        ''' </summary>
        Public Property DialogResult As Boolean
            Get
                Return Me._dialogResult
            End Get
            Set(value As Boolean)
                SetProperty(Me._dialogResult, value)
            End Set
        End Property

        ' === Apply changes back to the model ===

        Public Sub ApplyToItem()
            ' Throws when required edit data is incomplete so the user can fix the item.
            If String.IsNullOrWhiteSpace(Me._title) Then
                ' Every check runs before the first write to the model or to any sprint's ItemIds.
                ' A thrown ArgumentException therefore leaves both as they were.
                Throw New ArgumentException("Title is required.")
            End If

            ' Zero passes; only a negative value is rejected.
            If Me._storyPoints.HasValue AndAlso Me._storyPoints.Value < 0 Then
                Throw New ArgumentException("Story points cannot be negative.")
            End If

            If Me._estimatedHours.HasValue AndAlso Me._estimatedHours.Value < 0.0 Then
                Throw New ArgumentException("Estimated hours cannot be negative.")
            End If

            If Me._actualHours.HasValue AndAlso Me._actualHours.Value < 0.0 Then
                Throw New ArgumentException("Actual hours cannot be negative.")
            End If

            If Me._sprintId.HasValue Then
                ' The sprint Id must match a sprint in the project's list. An Id that is not there
                ' fails, even if the model already held it.
                Dim selectedSprint = Me._project.Sprints.FirstOrDefault(Function(s) s.Id = Me._sprintId.Value)
                If selectedSprint Is Nothing Then
                    Throw New ArgumentException("Choose an existing sprint.")
                End If

                ' Nullable.Equals treats two Nothing values as equal. Only a new sprint choice
                ' must be Planning or Active, so an item can stay in its current sprint whatever
                ' that sprint's status is.
                Dim changedSprint = Not Nullable.Equals(Me._sprintId, Me._item.SprintId)
                If changedSprint AndAlso selectedSprint.Status <> SprintStatus.Planning AndAlso selectedSprint.Status <> SprintStatus.Active Then
                    Throw New ArgumentException("Choose a planned or active sprint.")
                End If
            End If

            ' Move the item between sprint membership lists when sprint assignment changes.
            If Not Nullable.Equals(Me._item.SprintId, Me._sprintId) Then
                ' The Id is removed from every sprint, not just the old one. Choosing no sprint
                ' therefore removes the item from all sprint lists.
                For Each s In Me._project.Sprints
                    s.ItemIds.Remove(Me._item.Id)
                Next

                If Me._sprintId.HasValue Then
                    ' First finds a match here because the validation above already threw when no
                    ' sprint has this Id.
                    Dim targetSprint = Me._project.Sprints.First(Function(s) s.Id = Me._sprintId.Value)
                    targetSprint.ItemIds.Add(Me._item.Id)
                End If
            End If

            Me._item.Title = Me._title
            Me._item.Description = Me._description
            Me._item.ItemType = Me._itemType
            Me._item.Status = Me._status
            Me._item.Priority = Me._priority
            Me._item.StoryPoints = Me._storyPoints
            Me._item.BusinessValue = Me._businessValue
            Me._item.EpicId = Me._epicId
            Me._item.SprintId = Me._sprintId
            Me._item.AssigneeId = Me._assigneeId
            Me._item.PairAssigneeId = Me._pairAssigneeId
            Me._item.DueDate = Me._dueDate
            Me._item.EstimatedHours = Me._estimatedHours
            Me._item.ActualHours = Me._actualHours
            Me._item.BlockedReason = Me._blockedReason
            Me._item.Color = Me._color
            Me._item.SortOrder = Me._sortOrder

            ' Copy the reviewed acceptance criteria back to the model.
            Me._item.AcceptanceCriteria.Clear()
            ' The view model's own criterion objects are added, not copies. After this, the model
            ' and the dialog share the same instances, so a later toggle here changes the model
            ' directly.
            For Each criterion In Me._acceptanceCriteria
                Me._item.AcceptanceCriteria.Add(criterion)
            Next

            ' Copy the reviewed sub-tasks back to the model.
            Me._item.SubTasks.Clear()
            ' Same as the criteria: the sub-task instances become shared between this view model
            ' and the model.
            For Each task In Me._subTasks
                Me._item.SubTasks.Add(task)
            Next

            ' Save start and completion dates that match the selected status.
            If Me._status = SprintItemStatus.InProgress Then
                ' StartedDate is set only the first time the item is saved as InProgress and is
                ' never cleared. An item saved straight to Done keeps StartedDate as Nothing.
                If Not Me._item.StartedDate.HasValue Then
                    Me._item.StartedDate = Date.Now
                End If
            End If

            ' CompletedDate is set once, on the first save as Done. Saving with any other status
            ' clears it, so a reopened item that is completed again gets a new date.
            If Me._status = SprintItemStatus.Done Then
                If Not Me._item.CompletedDate.HasValue Then
                    Me._item.CompletedDate = Date.Now
                End If
            Else
                Me._item.CompletedDate = Nothing
            End If
        End Sub
    End Class

End Namespace
