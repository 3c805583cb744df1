Imports System.Windows

Public Class Application

    ''' <summary>
    ''' The splash is shown before the main window is built, so it stays visible while MainWindow is
    ''' constructed and during the five-second wait.
    ''' </summary>
    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Create the initial splash screen.
        Dim w_splash As New SplashWindow

        ' Show it.
        w_splash.Show()

        ' Create the main window for the application.
        Dim w_main As New MainWindow
        ' Add five seconds delay to show the splash screen; the UI thread keeps drawing it.
        Await Task.Delay(5000)
        ' Show the main window.
        w_main.Show()

        ' Close the splash screen.
        w_splash.Close()

    End Sub

End Class
