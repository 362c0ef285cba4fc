' Declares view-model navigation, either by type (needs a public parameterless constructor) or by
' instance. It adds GoBack, CanGoBack and a Navigated event.
Imports Phantom_Planner.ViewModels.Base

Namespace Services.Interfaces

    Public Interface ISprintNavigationService
        Sub NavigateTo(Of T As {ViewModelBase, New})()
        Sub NavigateTo(viewModel As ViewModelBase)
        Sub GoBack()
        ReadOnly Property CurrentViewModel As ViewModelBase
        ReadOnly Property CanGoBack As Boolean
        Event Navigated As EventHandler
    End Interface

End Namespace
