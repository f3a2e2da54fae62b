' At startup, keeps any command-line arguments and, unless one of them is "-nosplash", shows the
' splash image. The splash closes automatically, and it stays topmost only when no debugger is
' attached.
Partial Public Class Application
    Property SplashScreen As System.Windows.SplashScreen
    Property cmdArgs() As String() = {}

    Private Sub Application_Startup(sender As System.Object, e As System.Windows.StartupEventArgs) Handles Me.Startup
        'check for command line arguments
        If e.Args.Length > 0 Then
            cmdArgs = e.Args
        End If

        If Not cmdArgs.Contains("-nosplash") Then
            SplashScreen = New System.Windows.SplashScreen("images\splashscreen.png")
            If System.Diagnostics.Debugger.IsAttached Then
                SplashScreen.Show(True)
            Else
                SplashScreen.Show(True, True)
            End If


        End If

    End Sub
End Class
