Namespace Components
    ''' <summary>
    ''' The APLL window that MainWindow's APLL button opens through ShowChildWindowBehavior. Its DataContext is
    ''' the FunctionalDialogViewModel the ViewModelProvider makes for "win_apll&lt;N&gt;"; like FunctionalDialog, it
    ''' shows that functional group's view with its Read and Load commands. Its own XAML, since WPF loads a
    ''' window's XAML only into a class of the assembly that holds it (FunctionalDialog's is in Clock.Components).
    ''' </summary>
    Public Class ApllControl
        Inherits System.Windows.Window
    End Class
End Namespace
