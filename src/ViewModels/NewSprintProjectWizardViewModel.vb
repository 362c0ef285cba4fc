' Holds the state of a five-step wizard that gathers a new sprint project's settings and turns
' them into a SprintProject. CurrentStep drives the per-step visibility flags and the navigation
' flags, and the Next and Back commands move it by one, guarded by CanGoNext and CanGoBack. Each
' step's inputs are bound properties whose backing fields carry the defaults. Choosing a
' methodology regenerates the board columns through SprintTemplateService, and commands edit the
' team and criteria lists. BuildProject reads the backing fields and copies them into a new
' SprintProject; it does not check the current step or DialogResult.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Sprint.Models
Imports Phantom_Sprint.Models.Enums
Imports Phantom_Sprint.Services

Namespace ViewModels

    ''' <summary>
    ''' ViewModel for the multi-step New Sprint Project Wizard.
    ''' </summary>
    Public Class NewSprintProjectWizardViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Must stay declared above _boardColumns, because VB runs field initializers in
        ''' declaration order and _boardColumns' initializer calls this service; moved below, it
        ''' would still be Nothing at that point and construction would throw.
        ''' </summary>
        Private ReadOnly _templateService As New SprintTemplateService()

        ' ═══════════════════════════════════════════════════════════════
        '  STEP NAVIGATION
        ' ═══════════════════════════════════════════════════════════════

        Private _currentStep As Integer = 1
        ''' <summary>
        ''' The wizard has five fixed steps; IsStep1 to IsStep5 compare against literal numbers, so
        ''' a different count also means changing those flags.
        ''' </summary>
        Private _totalSteps As Integer = 5

        Public Property CurrentStep As Integer
            Get
                Return _currentStep
            End Get
            Set(value As Integer)
                ' SetProperty's result gates the extra notifications, so assigning the current
                ' value raises nothing; the listed properties are all computed from _currentStep
                ' and would show stale values without these calls.
                If SetProperty(_currentStep, value) Then
                    OnPropertyChanged(NameOf(IsStep1))
                    OnPropertyChanged(NameOf(IsStep2))
                    OnPropertyChanged(NameOf(IsStep3))
                    OnPropertyChanged(NameOf(IsStep4))
                    OnPropertyChanged(NameOf(IsStep5))
                    OnPropertyChanged(NameOf(CanGoBack))
                    OnPropertyChanged(NameOf(CanGoNext))
                    OnPropertyChanged(NameOf(IsLastStep))
                End If
            End Set
        End Property

        ''' <summary>
        ''' The setter raises only TotalSteps itself; CanGoNext and IsLastStep, which read
        ''' _totalSteps, are re-raised only when CurrentStep changes.
        ''' </summary>
        Public Property TotalSteps As Integer
            Get
                Return _totalSteps
            End Get
            Set(value As Integer)
                SetProperty(_totalSteps, value)
            End Set
        End Property

        Public ReadOnly Property IsStep1 As Boolean
            Get
                Return _currentStep = 1
            End Get
        End Property

        Public ReadOnly Property IsStep2 As Boolean
            Get
                Return _currentStep = 2
            End Get
        End Property

        Public ReadOnly Property IsStep3 As Boolean
            Get
                Return _currentStep = 3
            End Get
        End Property

        Public ReadOnly Property IsStep4 As Boolean
            Get
                Return _currentStep = 4
            End Get
        End Property

        Public ReadOnly Property IsStep5 As Boolean
            Get
                Return _currentStep = 5
            End Get
        End Property

        Public ReadOnly Property CanGoBack As Boolean
            Get
                ' Step 1 is the floor: at step 1 this is False, at step 2 True.
                Return _currentStep > 1
            End Get
        End Property

        Public ReadOnly Property CanGoNext As Boolean
            Get
                ' With five steps, step 4 gives 4 < 5, True; step 5 gives False, which disables
                ' NextCommand.
                Return _currentStep < _totalSteps
            End Get
        End Property

        Public ReadOnly Property IsLastStep As Boolean
            Get
                ' Step 5 of 5 gives True, while CanGoNext is False at the same step.
                Return _currentStep = _totalSteps
            End Get
        End Property

        ' ═══════════════════════════════════════════════════════════════
        '  STEP 1: METHODOLOGY
        ' ═══════════════════════════════════════════════════════════════

        Private _selectedMethodology As MethodologyTemplate = MethodologyTemplate.Scrum

        Public Property SelectedMethodology As MethodologyTemplate
            Get
                Return _selectedMethodology
            End Get
            Set(value As MethodologyTemplate)
                ' A methodology change replaces the whole column collection with a fresh default
                ' set, so any column edits made in step 4 are lost; the backing field is written
                ' directly, so BoardColumns is raised by hand.
                If SetProperty(_selectedMethodology, value) Then
                    ' Update board columns based on methodology
                    _boardColumns = _templateService.GetDefaultBoardColumns(value)
                    OnPropertyChanged(NameOf(BoardColumns))

                    ' Auto-enable pair programming for XP
                    If value = MethodologyTemplate.ExtremeProgramming Then
                        ' Choosing Extreme Programming forces pair programming on, but choosing
                        ' another methodology afterwards leaves it on rather than resetting it.
                        _enablePairProgramming = True
                        OnPropertyChanged(NameOf(EnablePairProgramming))
                    End If
                End If
            End Set
        End Property

        ' ═══════════════════════════════════════════════════════════════
        '  STEP 2: PROJECT INFO
        ' ═══════════════════════════════════════════════════════════════

        Private _projectName As String = String.Empty
        Public Property ProjectName As String
            Get
                Return _projectName
            End Get
            Set(value As String)
                SetProperty(_projectName, value)
            End Set
        End Property

        Private _description As String = String.Empty
        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                SetProperty(_description, value)
            End Set
        End Property

        Private _startDate As Date = Date.Today
        Public Property StartDate As Date
            Get
                Return _startDate
            End Get
            Set(value As Date)
                SetProperty(_startDate, value)
            End Set
        End Property

        ''' <summary>
        ''' Copied unchanged into SprintProject.DefaultSprintDuration; no range check is made here,
        ''' so zero or negative values pass through.
        ''' </summary>
        Private _defaultSprintDuration As Integer = 14
        Public Property DefaultSprintDuration As Integer
            Get
                Return _defaultSprintDuration
            End Get
            Set(value As Integer)
                SetProperty(_defaultSprintDuration, value)
            End Set
        End Property

        ' ═══════════════════════════════════════════════════════════════
        '  STEP 3: TEAM SETUP
        ' ═══════════════════════════════════════════════════════════════

        Private _teamMembers As New ObservableCollection(Of TeamMember)()
        ''' <summary>
        ''' Commands and BuildProject use the backing field, so they act on whatever collection was
        ''' last assigned here.
        ''' </summary>
        Public Property TeamMembers As ObservableCollection(Of TeamMember)
            Get
                Return _teamMembers
            End Get
            Set(value As ObservableCollection(Of TeamMember))
                SetProperty(_teamMembers, value)
            End Set
        End Property

        Private _newMemberFirstName As String = String.Empty
        Public Property NewMemberFirstName As String
            Get
                Return _newMemberFirstName
            End Get
            Set(value As String)
                SetProperty(_newMemberFirstName, value)
            End Set
        End Property

        Private _newMemberLastName As String = String.Empty
        Public Property NewMemberLastName As String
            Get
                Return _newMemberLastName
            End Get
            Set(value As String)
                SetProperty(_newMemberLastName, value)
            End Set
        End Property

        Private _newMemberRole As TeamRole = TeamRole.Developer
        Public Property NewMemberRole As TeamRole
            Get
                Return _newMemberRole
            End Get
            Set(value As TeamRole)
                SetProperty(_newMemberRole, value)
            End Set
        End Property

        ''' <summary>
        ''' Same default that AddTeamMember restores after each added member.
        ''' </summary>
        Private _newMemberCapacity As Double = 40
        Public Property NewMemberCapacity As Double
            Get
                Return _newMemberCapacity
            End Get
            Set(value As Double)
                SetProperty(_newMemberCapacity, value)
            End Set
        End Property

        ' ═══════════════════════════════════════════════════════════════
        '  STEP 4: BOARD CONFIGURATION
        ' ═══════════════════════════════════════════════════════════════

        Private _boardColumns As ObservableCollection(Of BoardColumn) = _templateService.GetDefaultBoardColumns(MethodologyTemplate.Scrum)
        ''' <summary>
        ''' Starts with the Scrum defaults, matching the initial _selectedMethodology, so step 4
        ''' shows columns before the user touches step 1.
        ''' </summary>
        Public Property BoardColumns As ObservableCollection(Of BoardColumn)
            Get
                Return _boardColumns
            End Get
            Set(value As ObservableCollection(Of BoardColumn))
                SetProperty(_boardColumns, value)
            End Set
        End Property

        Private _pointScale As PointScale = PointScale.Fibonacci
        Public Property PointScale As PointScale
            Get
                Return _pointScale
            End Get
            Set(value As PointScale)
                SetProperty(_pointScale, value)
            End Set
        End Property

        ''' <summary>
        ''' Default Definition of Done items; users can add and remove entries through the commands
        ''' below.
        ''' </summary>
        Private _definitionOfDone As New ObservableCollection(Of String) From {
            "Code reviewed",
            "Unit tests pass",
            "Acceptance criteria met",
            "Documentation updated"
        }
        Public Property DefinitionOfDone As ObservableCollection(Of String)
            Get
                Return _definitionOfDone
            End Get
            Set(value As ObservableCollection(Of String))
                SetProperty(_definitionOfDone, value)
            End Set
        End Property

        Private _definitionOfReady As New ObservableCollection(Of String) From {
            "Acceptance criteria defined",
            "Story points estimated",
            "Dependencies identified"
        }
        Public Property DefinitionOfReady As ObservableCollection(Of String)
            Get
                Return _definitionOfReady
            End Get
            Set(value As ObservableCollection(Of String))
                SetProperty(_definitionOfReady, value)
            End Set
        End Property

        ' ═══════════════════════════════════════════════════════════════
        '  STEP 5: SETTINGS
        ' ═══════════════════════════════════════════════════════════════

        Private _enablePairProgramming As Boolean
        Public Property EnablePairProgramming As Boolean
            Get
                Return _enablePairProgramming
            End Get
            Set(value As Boolean)
                SetProperty(_enablePairProgramming, value)
            End Set
        End Property

        Private _enableStandUpTracking As Boolean = True
        Public Property EnableStandUpTracking As Boolean
            Get
                Return _enableStandUpTracking
            End Get
            Set(value As Boolean)
                SetProperty(_enableStandUpTracking, value)
            End Set
        End Property

        Private _enableImpedimentTracking As Boolean = True
        Public Property EnableImpedimentTracking As Boolean
            Get
                Return _enableImpedimentTracking
            End Get
            Set(value As Boolean)
                SetProperty(_enableImpedimentTracking, value)
            End Set
        End Property

        ' ═══════════════════════════════════════════════════════════════
        '  DIALOG RESULT
        ' ═══════════════════════════════════════════════════════════════

        Private _dialogResult As Boolean
        Public Property DialogResult As Boolean
            Get
                Return _dialogResult
            End Get
            Set(value As Boolean)
                SetProperty(_dialogResult, value)
            End Set
        End Property

        ' ═══════════════════════════════════════════════════════════════
        '  COMMANDS
        ' ═══════════════════════════════════════════════════════════════

        Private _nextCommand As RelayCommand
        Public ReadOnly Property NextCommand As RelayCommand
            Get
                If _nextCommand Is Nothing Then
                    ' Each command is created on first read and then cached, so every binding gets
                    ' the same instance; its CanExecute reads CanGoNext, which keeps Next from
                    ' moving past the last step.
                    _nextCommand = New RelayCommand(Sub(param) CurrentStep += 1, Function(param) CanGoNext)
                End If
                Return _nextCommand
            End Get
        End Property

        Private _backCommand As RelayCommand
        Public ReadOnly Property BackCommand As RelayCommand
            Get
                If _backCommand Is Nothing Then
                    ' CanGoBack keeps this from going below step 1; the CurrentStep setter itself
                    ' does not clamp.
                    _backCommand = New RelayCommand(Sub(param) CurrentStep -= 1, Function(param) CanGoBack)
                End If
                Return _backCommand
            End Get
        End Property

        Private _addTeamMemberCommand As RelayCommand
        Public ReadOnly Property AddTeamMemberCommand As RelayCommand
            Get
                If _addTeamMemberCommand Is Nothing Then
                    ' Only the first name is required; the last name may stay empty.
                    _addTeamMemberCommand = New RelayCommand(Sub(param) AddTeamMember(), Function(param) Not String.IsNullOrWhiteSpace(_newMemberFirstName))
                End If
                Return _addTeamMemberCommand
            End Get
        End Property

        Private _removeTeamMemberCommand As RelayCommand
        Public ReadOnly Property RemoveTeamMemberCommand As RelayCommand
            Get
                If _removeTeamMemberCommand Is Nothing Then
                    ' The command parameter is expected to be the TeamMember to remove;
                    ' RemoveTeamMember ignores other types.
                    _removeTeamMemberCommand = New RelayCommand(Sub(param) RemoveTeamMember(param), Function(param) param IsNot Nothing)
                End If
                Return _removeTeamMemberCommand
            End Get
        End Property

        Private _addDodItemCommand As RelayCommand
        Public ReadOnly Property AddDodItemCommand As RelayCommand
            Get
                If _addDodItemCommand Is Nothing Then
                    ' Adds a fixed placeholder text, and duplicates are allowed, so clicking twice
                    ' gives two identical "New criteria" entries.
                    _addDodItemCommand = New RelayCommand(Sub(param) _definitionOfDone.Add("New criteria"), Nothing)
                End If
                Return _addDodItemCommand
            End Get
        End Property

        Private _removeDodItemCommand As RelayCommand
        Public ReadOnly Property RemoveDodItemCommand As RelayCommand
            Get
                If _removeDodItemCommand Is Nothing Then
                    ' Collection Remove deletes the first equal string, so with two "New criteria"
                    ' entries the earlier one is removed, whichever row supplied the parameter.
                    _removeDodItemCommand = New RelayCommand(Sub(param) _definitionOfDone.Remove(CStr(param)), Function(param) param IsNot Nothing AndAlso _definitionOfDone.Count > 0)
                End If
                Return _removeDodItemCommand
            End Get
        End Property

        Private _addDorItemCommand As RelayCommand
        Public ReadOnly Property AddDorItemCommand As RelayCommand
            Get
                If _addDorItemCommand Is Nothing Then
                    ' Same placeholder behaviour as the Definition of Done list.
                    _addDorItemCommand = New RelayCommand(Sub(param) _definitionOfReady.Add("New criteria"), Nothing)
                End If
                Return _addDorItemCommand
            End Get
        End Property

        Private _removeDorItemCommand As RelayCommand
        Public ReadOnly Property RemoveDorItemCommand As RelayCommand
            Get
                If _removeDorItemCommand Is Nothing Then
                    ' Same first-match removal as the Definition of Done list.
                    _removeDorItemCommand = New RelayCommand(Sub(param) _definitionOfReady.Remove(CStr(param)), Function(param) param IsNot Nothing AndAlso _definitionOfReady.Count > 0)
                End If
                Return _removeDorItemCommand
            End Get
        End Property

        ' ═══════════════════════════════════════════════════════════════
        '  COMMAND IMPLEMENTATIONS
        ' ═══════════════════════════════════════════════════════════════

        Private Sub AddTeamMember()
            ' Built from the current input fields; new members always start active.
            Dim member As New TeamMember() With {
                .FirstName = _newMemberFirstName,
                .LastName = _newMemberLastName,
                .Role = _newMemberRole,
                .DefaultCapacityHours = _newMemberCapacity,
                .IsActive = True
            }
            ' Added to the backing collection, so the currently bound TeamMembers collection sees
            ' the addition.
            _teamMembers.Add(member)

            ' Reset fields
            NewMemberFirstName = String.Empty
            ' The resets, like the first-name one above, go through the properties so change
            ' notifications clear the bound inputs; the empty first name then makes
            ' AddTeamMemberCommand's CanExecute False until a new name is entered.
            NewMemberLastName = String.Empty
            NewMemberRole = TeamRole.Developer
            NewMemberCapacity = 40
        End Sub

        Private Sub RemoveTeamMember(param As Object)
            ' TryCast yields Nothing for a parameter that is not a TeamMember, and the removal is
            ' then skipped.
            Dim member As TeamMember = TryCast(param, TeamMember)
            If member IsNot Nothing Then
                ' Remove takes out the first item equal to this member and does nothing if it is
                ' not in the list.
                _teamMembers.Remove(member)
            End If
        End Sub

        ' ═══════════════════════════════════════════════════════════════
        '  BUILD PROJECT
        ' ═══════════════════════════════════════════════════════════════

        ''' <summary>
        ''' Builds a SprintProject from the wizard values.
        ''' </summary>
        Public Function BuildProject() As SprintProject
            ' A null or whitespace-only name becomes "New Sprint Project"; the description is
            ' passed through as is. Created and modified dates come from two separate Date.Now
            ' calls.
            Dim project As New SprintProject() With {
                .Name = If(String.IsNullOrWhiteSpace(_projectName), "New Sprint Project", _projectName),
                .Methodology = _selectedMethodology,
                .Description = _description,
                .StartDate = _startDate,
                .DefaultSprintDuration = _defaultSprintDuration,
                .PointScale = _pointScale,
                .CreatedDate = Date.Now,
                .ModifiedDate = Date.Now
            }

            ' Copy board columns
            For Each column In _boardColumns
                ' Items are added in the wizard's order, so the column order shown in step 4 is
                ' the project's column order; this relies on SprintProject providing a non-null
                ' BoardColumns collection.
                project.BoardColumns.Add(column)
            Next

            ' Copy team members
            For Each member In _teamMembers
                ' Team members are appended in the order they were added in step 3.
                project.TeamMembers.Add(member)
            Next

            ' Copy definition of done/ready
            For Each dod In _definitionOfDone
                ' Each criterion string is appended in order, including duplicates or untouched
                ' "New criteria" placeholders.
                project.DefinitionOfDone.Add(dod)
            Next
            For Each dor In _definitionOfReady
                project.DefinitionOfReady.Add(dor)
            Next

            ' Apply settings
            project.Settings.EnablePairProgramming = _enablePairProgramming
            ' Settings must already exist on the new SprintProject, since these lines assign into
            ' it without creating it.
            project.Settings.EnableStandUpTracking = _enableStandUpTracking
            project.Settings.EnableImpedimentTracking = _enableImpedimentTracking

            ' No validation happens here; the caller gets a project even if the wizard was not
            ' finished or DialogResult is False.
            Return project
        End Function

    End Class

End Namespace
