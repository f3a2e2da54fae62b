' Fills the digital-PLL summary panel. SetManager hands each of the six profile sub-panels its own
' profile manager, then binds the frequency-lock, phase-lock and active-profile displays to the
' DPLL manager. Every binding here is one-way, so the panel only reflects manager state and never
' writes back to it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.ComponentModel

Public Class SummaryDpll
    Inherits SummaryBase

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Manager As DpllManager

    Sub SetManager(ByRef mgmt As DpllManager)
        Manager = mgmt
        Dim index As Integer = 0
        ' Panels map to profiles by position, from Profile0 at index 0 to Profile5 at index 5, so
        ' Manager.Profiles needs at least six entries.
        For Each p In {Profile0, Profile1, Profile2, Profile3, Profile4, Profile5}
            p.SetManager(Manager.Profiles(index))
            index += 1
        Next
        Dim Bind As Data.Binding

        Bind = New Data.Binding("FreqLocked")
        Bind.Source = Manager
        Bind.Mode = Data.BindingMode.OneWay
        freq_locked.SetBinding(Primitives.ToggleButton.IsCheckedProperty, Bind)

        Bind = New Data.Binding("PhaseLocked")
        Bind.Source = Manager
        Bind.Mode = Data.BindingMode.OneWay
        phase_locked.SetBinding(Primitives.ToggleButton.IsCheckedProperty, Bind)

        ' The active profile's name, as level_dpll shows it.
        active_profile.SetBinding(TextBlock.TextProperty, New Data.Binding("ActiveProfileDisplay") With {.Source = Manager, .Mode = Data.BindingMode.OneWay})
    End Sub


End Class
