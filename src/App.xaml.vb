' Builds the main view model, sets it as a new main window's DataContext and shows it; closing
' that window ends the application.
Imports System.Windows

Public Class Application
    Protected Overrides Sub OnStartup(ByVal e As StartupEventArgs)
        MyBase.OnStartup(e)

        ShutdownMode = System.Windows.ShutdownMode.OnMainWindowClose

        '
        Dim MainWindowVM As New MainWindowVM()
        '
        MainWindow = New MainWindowV()
        MainWindow.DataContext = MainWindowVM
        MainWindow.Show()
    End Sub
End Class
