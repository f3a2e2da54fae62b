Namespace Components
    ''' <summary>
    ''' The DISTRIBUTION window that MainWindow's DISTRIBUTION button opens through ShowChildWindowBehavior. Its
    ''' DataContext is the FunctionalDialogViewModel the ViewModelProvider makes for "win_dist&lt;N&gt;"; like
    ''' FunctionalDialog, it shows that functional group's view with its Read and Load commands.
    ''' </summary>
    Public Class Distribution0Ctrl
        Inherits Clock.Components.Windows.FunctionalDialog
    End Class
End Namespace
