' Shows one DPLL profile as a summary row. SetManager binds the row's visibility to the profile's
' Enabled flag and its text fields to the profile's display strings, then makes the profile
' manager the DataContext. ProfileIndex only sets the title label and does not choose which
' profile is shown.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.ComponentModel

Public Class SummaryDpllProfile
    Inherits SummaryBase

    Private Manager As DpllProfileManager

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Sub SetManager(ByRef mgmt As DpllProfileManager)
        Manager = mgmt
        Dim Bind As Data.Binding
        Bind = New Data.Binding("Enabled")
        Bind.Source = Manager
        Bind.Mode = Data.BindingMode.OneWay
        ' Enabled passes through this converter resource before it reaches Visibility, which
        ' expects a Visibility value rather than a Boolean.
        Bind.Converter = Me.Resources("EnableToCollapsedConverter")
        Container.SetBinding(TextBlock.VisibilityProperty, Bind)
        Bind = New Data.Binding("SourceDisplay")
        Bind.Source = Manager
        Bind.Mode = Data.BindingMode.OneWay
        Me.source.SetBinding(TextBlock.TextProperty, Bind)
        Bind = New Data.Binding("LoopModeDisplay")
        Bind.Source = Manager
        Bind.Mode = Data.BindingMode.OneWay
        Me.Mode.SetBinding(TextBlock.TextProperty, Bind)
        Bind = New Data.Binding("TagModeDisplay")
        Bind.Source = Manager
        Bind.Mode = Data.BindingMode.OneWay
        Me.tagMode.SetBinding(TextBlock.TextProperty, Bind)
        Bind = New Data.Binding("FeedbackDisplay")
        Bind.Source = Manager
        Bind.Mode = Data.BindingMode.OneWay
        Me.feedback.SetBinding(TextBlock.TextProperty, Bind)
        Bind = New Data.Binding("BandwidthDisplay")
        Bind.Source = Manager
        Bind.Mode = Data.BindingMode.OneWay
        Me.lbw.SetBinding(TextBlock.TextProperty, Bind)
        ' Setting DataContext lets any bindings declared in the XAML without an explicit source
        ' resolve against this profile manager.
        Me.DataContext = Manager
    End Sub

    Private _ProfileIndex As UShort = 0

    Public Property ProfileIndex As UShort
        Get
            Return _ProfileIndex
        End Get
        Set(value As UShort)
            _ProfileIndex = value
            ' For example, a value of 3 gives the title "Prof3: ". The backing field is stored
            ' first, so the getter always matches the label.
            title.Text = "Prof" + value.ToString() + ": "
        End Set
    End Property

End Class
