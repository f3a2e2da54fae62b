Partial Public Class block_divider_dpll_ad9546_alt
    Inherits baseDivider

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.DataContext = Me

    End Sub

    Private _expanded As Boolean = False
    ''' <summary>
    ''' DataContext is the control itself, so the notification updates bindings in its own XAML.
    ''' </summary>
    Public Property Expanded() As Boolean
        Get
            Return _expanded
        End Get
        Set(ByVal value As Boolean)
            _expanded = value
            NotifyPropertyChanged("Expanded")
        End Set
    End Property

End Class
