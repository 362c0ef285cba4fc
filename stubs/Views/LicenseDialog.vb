' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.Views.Dialogs), which cannot be had here.
Imports System.Windows
Imports System.Windows.Controls
Imports Phantom_Planner.Services

Namespace Views.Dialogs

    ''' <summary>
    ''' Tells the user that the program is not licensed and which features stay locked.
    ''' </summary>
    Public Class LicenseDialog
        Inherits Window

        Public Sub New(service As LicenseService)
            Title = service.ProductName & " - License"
            SizeToContent = SizeToContent.WidthAndHeight
            ResizeMode = ResizeMode.NoResize
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            Dim closeButton As New Button With {.Content = "Close", .IsCancel = True, .IsDefault = True, .HorizontalAlignment = HorizontalAlignment.Right, .Padding = New Thickness(16, 4, 16, 4)}
            AddHandler closeButton.Click, Sub(s, e) Close()
            Dim panel As New StackPanel With {.Margin = New Thickness(20), .MaxWidth = 420}
            panel.Children.Add(New TextBlock With {.Text = $"{service.ProductName} is not licensed.", .FontWeight = FontWeights.Bold})
            panel.Children.Add(New TextBlock With {.Text = $"Locked features: {service.LockedFeatures}", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 16)})
            panel.Children.Add(closeButton)
            Content = panel
        End Sub

    End Class

End Namespace
