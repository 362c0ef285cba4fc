Imports Phantom_Planner.Services
Imports Phantom_Planner.Views.Dialogs

Namespace Services

''' <summary>
''' Licensing facade for Phantom Sprint, powered by <see cref="LicenseService"/>.
''' </summary>
Public Module SprintLicense

    Private _service As LicenseService

    ''' <summary>The underlying license service.</summary>
    Public ReadOnly Property Service As LicenseService
        Get
            ' The service is created on first access and is then reused for every later call.
            If _service Is Nothing Then
                _service = New LicenseService(
                    130,
                    "phantom-sprint",
                    "Phantom Sprint",
                    LockedFeatures)
            End If
            Return _service
        End Get
    End Property

    ''' <summary>Whether the application is currently licensed.</summary>
    Public ReadOnly Property IsLicensed As Boolean
        Get
            Return Service.IsLicensed
        End Get
    End Property

    ''' <summary>Features that are disabled until a license is activated.</summary>
    Public Const LockedFeatures As String = "Burndown charts, Retrospectives, Epics, Metrics, report exports and Phantom Planner import"

    ''' <summary>Shows the license dialog.</summary>
    Public Function ShowDialog() As Boolean
        Dim dialog = New LicenseDialog(Service)
        Dim owner = System.Windows.Application.Current.MainWindow
        ' The owner is set only when the main window is loaded, so the dialog can also be shown
        ' before the main window exists.
        If owner IsNot Nothing AndAlso owner.IsLoaded Then
            dialog.Owner = owner
        End If
        dialog.ShowDialog()
        ' The result comes from the service state after the dialog closes, not from the dialog's
        ' own return value.
        Return Service.IsLicensed
    End Function

    ''' <summary>Ensures the application is licensed.</summary>
    Public Function EnsureLicensed() As Boolean
        ' The dialog is shown only when the application is not already licensed.
        Return IsLicensed OrElse ShowDialog()
    End Function

End Module

End Namespace
