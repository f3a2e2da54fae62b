Public Class ENGWindow
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' The window binds to the clock view model that DevCommWrapper returns, nothing else.
        Me.DataContext = DevCommWrapper.GetClockViewModel

    End Sub


End Class
