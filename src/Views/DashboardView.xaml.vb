' Code-behind for the dashboard user control, declaring only its UserControl base.
Imports System.Windows.Controls

Namespace Views
Public Class DashboardView
    Inherits UserControl

End Class
End Namespace
