' Keeps one current view model and a stack of earlier ones, so navigation can be undone in reverse
' order. Both NavigateTo overloads push the current model before replacing it, GoBack pops one
' back, and each change raises Navigated so listeners can reread CurrentViewModel. The generic
' overload gets its instance from the injected factory.
Imports Phantom_Sprint.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace Services

    ''' <summary>
    ''' Navigation service for Phantom Sprint that manages ViewModel-based navigation
    ''' with a simple back stack.
    ''' </summary>
    Public Class SprintNavigationService
        Implements ISprintNavigationService

        ''' <summary>
        ''' Given the requested type; its result becomes the current view model.
        ''' </summary>
        Private ReadOnly _viewModelFactory As Func(Of Type, ViewModelBase)
        Private ReadOnly _backStack As New Stack(Of ViewModelBase)()
        Private _currentViewModel As ViewModelBase

        Public Sub New(viewModelFactory As Func(Of Type, ViewModelBase))
            _viewModelFactory = viewModelFactory
        End Sub

        Public ReadOnly Property CurrentViewModel As ViewModelBase Implements ISprintNavigationService.CurrentViewModel
            Get
                Return _currentViewModel
            End Get
        End Property

        Public ReadOnly Property CanGoBack As Boolean Implements ISprintNavigationService.CanGoBack
            Get
                Return _backStack.Count > 0
            End Get
        End Property

        Public Event Navigated As EventHandler Implements ISprintNavigationService.Navigated

        Public Sub NavigateTo(Of T As {ViewModelBase, New})() Implements ISprintNavigationService.NavigateTo
            ' The first navigation has nothing to push, so CanGoBack stays false until a second
            ' one; after A then B the stack holds A.
            If _currentViewModel IsNot Nothing Then
                _backStack.Push(_currentViewModel)
            End If
            _currentViewModel = _viewModelFactory(GetType(T))
            RaiseEvent Navigated(Me, EventArgs.Empty)
        End Sub

        Public Sub NavigateTo(viewModel As ViewModelBase) Implements ISprintNavigationService.NavigateTo
            If _currentViewModel IsNot Nothing Then
                _backStack.Push(_currentViewModel)
            End If
            _currentViewModel = viewModel
            RaiseEvent Navigated(Me, EventArgs.Empty)
        End Sub

        Public Sub GoBack() Implements ISprintNavigationService.GoBack
            ' An empty stack returns without raising Navigated.
            If _backStack.Count = 0 Then Return
            ' The model being left is not pushed anywhere, so there is no forward history.
            _currentViewModel = _backStack.Pop()
            RaiseEvent Navigated(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
