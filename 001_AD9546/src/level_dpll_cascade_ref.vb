''' <summary>
''' Shows one cascade reference path: a single divider whose value is displayed in input_freq and
''' drives net_out. SetManager ties the divider's entry box to the profile manager's
''' CascadeDivideDisplay. SetFrequencyLimits applies the ndiv range to the divider and its display,
''' and the dpd range to its output nets.
''' </summary>
Public Class level_dpll_cascade_ref
    Inherits levelSourceContainer
    Dim Manager As DpllProfileManager

    Sub New()
        InitializeComponent()
        RenderView()

        divide._linkeddisplays.Add(input_freq)
        divide._linkedgnets.Add(net_out)
        For Each divider As baseBlock In New block_divider_cascade_ref() {divide}
            _linkedcnets.Add(divider.net_io(0))
        Next
    End Sub

    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        Manager = mgmt

        With divide
            ' User edits reach the manager through this callback, while the OneWay binding below
            ' only carries manager changes back to the text box, so the two together form the
            ' round trip.
            .UpdateUserDivide = Sub(x)
                                     Manager.CascadeDivideDisplay = x
                                 End Sub
            Dim dividerBinding = New Data.Binding("CascadeDivideDisplay") With {.Source = Manager, .Mode = Data.BindingMode.OneWay}
            .divEntry.SetBinding(TextBox.TextProperty, dividerBinding)
            AddHandler Manager.CascadeDivideUpdated, AddressOf .DivideChanged
        End With
    End Sub

    Public Overrides Sub SetFrequencyLimits(ByVal limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)
        Dim dividers As List(Of baseBlock) = New List(Of baseBlock) From {divide},
            min As Double, max As Double

        min = limits.min.dpll.ndiv
        max = limits.max.dpll.ndiv

        ' With only divide in the list, each loop runs once.
        For Each b As baseBlock In dividers
            b._fminimum = min
            b._fmaximum = max
        Next

        input_freq._fminimum = min
        input_freq._fmaximum = max

        min = limits.min.dpll.dpd
        max = limits.max.dpll.dpd

        ' Output nets are bounded by the dpd range rather than ndiv; net_out is among them because
        ' the constructor added it to _linkedgnets.
        For Each b As baseBlock In dividers
            For Each n As net_generic In b._linkedgnets
                n._fminimum = min
                n._fmaximum = max
            Next
        Next
    End Sub
End Class
