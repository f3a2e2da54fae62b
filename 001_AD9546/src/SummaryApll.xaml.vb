' Wires the analog-PLL summary panel to the Apll object of a channel manager, showing its PFD and
' VCO frequency text and its lock state. SetManager must run before the panel shows live values.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Public Class SummaryApll
    Inherits SummaryBase

    Dim Manager As ChannelManager

    Sub SetManager(ByRef mgmt As ChannelManager)
        Manager = mgmt

        Dim Bind As New Data.Binding("PfdFrequencyDisplay")
        ' The source is the Apll object held when SetManager is called, so replacing Manager.Apll
        ' later leaves these bindings on the old object.
        Bind.Source = Manager.Apll
        Bind.Mode = Data.BindingMode.OneWay
        freq_pfd.SetBinding(TextBlock.TextProperty, Bind)

        Bind = New Data.Binding("VcoFrequencyDisplay")
        Bind.Source = Manager.Apll
        Bind.Mode = Data.BindingMode.OneWay
        freq_vco.SetBinding(TextBlock.TextProperty, Bind)

        Bind = New Data.Binding("Locked")
        Bind.Source = Manager.Apll
        Bind.Mode = Data.BindingMode.OneWay
        locked_indicator.SetBinding(CheckBox.IsCheckedProperty, Bind)

    End Sub

End Class
