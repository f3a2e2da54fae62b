Namespace Components
    ''' <summary>
    ''' The DISTRIBUTION window that MainWindow's DISTRIBUTION button opens through ShowChildWindowBehavior. Its
    ''' DataContext is the FunctionalDialogViewModel the ViewModelProvider makes for "win_dist&lt;N&gt;"; like
    ''' FunctionalDialog, it shows that functional group's view with its Read and Load commands. Its own XAML, since
    ''' WPF loads a window's XAML only into a class of the assembly that holds it (FunctionalDialog's is in Clock.Components).
    ''' </summary>
    Public Class Distribution0Ctrl
        Inherits System.Windows.Window
    End Class
End Namespace
