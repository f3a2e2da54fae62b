Namespace Components
    ''' <summary>
    ''' The APLL window that MainWindow's APLL button opens through ShowChildWindowBehavior. Its DataContext is
    ''' the FunctionalDialogViewModel the ViewModelProvider makes for "win_apll&lt;N&gt;"; like FunctionalDialog, it
    ''' shows that functional group's view with its Read and Load commands.
    ''' </summary>
    Public Class ApllControl
        Inherits Clock.Components.Windows.FunctionalDialog
    End Class
End Namespace
