' Catches any exception that reaches the WPF dispatcher unhandled, appends a timestamped entry to
' error.log in a PhantomSprint folder under the user's roaming application data, then shows the
' message and the log path in an error dialog. The entry holds the exception type, message and
' stack trace.
Imports System.IO
Imports System.Windows

Class Application
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Dim errorLogDirectory As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PhantomSprint")
        If Not Directory.Exists(errorLogDirectory) Then
            Directory.CreateDirectory(errorLogDirectory)
        End If
        Dim errorLogPath As String = System.IO.Path.Combine(errorLogDirectory, "error.log")
        ' The time is local, with one entry per exception and a trailing newline so appended
        ' entries stay separated.
        Dim errorMessage As String = $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] {e.Exception.GetType().Name}: {e.Exception.Message}{Environment.NewLine}{e.Exception.StackTrace}{Environment.NewLine}"
        Try
            File.AppendAllText(errorLogPath, errorMessage)
        Catch
            ' If we cannot write to the log, swallow the exception to prevent a recursive crash.
        End Try
        MessageBox.Show(
            $"An unexpected error occurred:{Environment.NewLine}{Environment.NewLine}{e.Exception.Message}{Environment.NewLine}{Environment.NewLine}Details have been logged to:{Environment.NewLine}{errorLogPath}",
            "Phantom Sprint - Error",
            MessageBoxButton.OK,
            MessageBoxImage.Error)
        ' Marking the exception handled keeps the application running once the dialog closes,
        ' instead of letting it terminate.
        e.Handled = True
    End Sub
End Class
