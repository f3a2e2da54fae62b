''' <summary>
''' An empty class with no members of its own.
''' </summary>
Public Class bSplashScreen

End Class
