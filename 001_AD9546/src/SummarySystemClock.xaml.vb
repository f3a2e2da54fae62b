' Shows the system clock's summary: SetManager binds the input, PFD and VCO frequency texts and
' the locked and stable check boxes to a SystemClockManager. Every binding is OneWay, so the check
' boxes only mirror the manager's state and a click on them never writes back. Calling SetManager
' again replaces each binding with one on the new manager.
Imports System.Windows.Controls

Imports System.Windows.Data
Partial Public Class SummarySystemClock
    Inherits SummaryBase

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub SetManager(ByRef mgmt As SystemClockManager)
        Manager = mgmt
        'Add bindings
        Dim bind_freq As New Binding("FrequencyDisplay")
        bind_freq.Source = Manager
        bind_freq.Mode = BindingMode.OneWay
        freq_in.SetBinding(TextBlock.TextProperty, bind_freq)

        Dim bind_freq_pfd As New Binding("PfdFrequencyDisplay")
        bind_freq_pfd.Source = Manager
        bind_freq_pfd.Mode = BindingMode.OneWay
        freq_pfd.SetBinding(TextBlock.TextProperty, bind_freq_pfd)

        Dim bind_freq_vco As New Binding("VcoFrequencyDisplay")
        bind_freq_vco.Source = Manager
        bind_freq_vco.Mode = BindingMode.OneWay
        freq_vco.SetBinding(TextBlock.TextProperty, bind_freq_vco)

        Dim bind_lock As New Binding("Locked")
        bind_lock.Source = Manager
        bind_lock.Mode = BindingMode.OneWay
        locked_indicator.SetBinding(CheckBox.IsCheckedProperty, bind_lock)

        Dim bind_stable As New Binding("Stable")
        bind_stable.Source = Manager
        bind_stable.Mode = BindingMode.OneWay
        stable_indicator.SetBinding(CheckBox.IsCheckedProperty, bind_stable)

    End Sub

    Private Manager As SystemClockManager
End Class
