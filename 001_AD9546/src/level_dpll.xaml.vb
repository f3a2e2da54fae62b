' Connects a DPLL panel to a DpllManager by binding entries and status text to manager properties
' and subscribing indicators to manager events. SetManager must run before any of these bindings
' or handlers exist. SetFrequencyLimits passes limits down to every profile and to the sdm and
' control elements. The Channel and SelectedProfile setters copy their value to every profile and
' then raise change notification.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Data
Public Class level_dpll
    Inherits baseLevel
    Private Manager As DpllManager
    Private _selected_profile As Object
    Private _chan As UShort = 0
    Public profiles As List(Of level_dpll_profile)

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        profiles = New List(Of level_dpll_profile) From {profile0, profile1, profile2, profile3, profile4, profile5}
        RenderView()
        ' Lets bindings that set no Source resolve against this control's own properties, such as
        ' Channel and SelectedProfile.
        DataContext = Me

    End Sub


    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        ' mgmt must be a DpllManager, since this assignment narrows the BaseManager to that type.
        Manager = mgmt
        With sdm.fEntry
            ' Edits typed into the frequency entry are written back to the manager's FTW.
            .UpdateUserDivide = Sub(x As String) Manager.FTW = x
            .divEntry.SetBinding(TextBox.TextProperty, New Binding("FTW") With {.Source = Manager})
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged
        End With


        With sdm
            .UpdateUserDivide = Sub(x As String) Manager.TotalDivideDisplay = x
            ' The binding is one-way, so the manager only refreshes the text; user edits reach
            ' TotalDivideDisplay only through UpdateUserDivide.
            .divEntry.SetBinding(TextBox.TextProperty, New Binding("TotalDivideDisplay") With {.Source = Manager, .Mode = BindingMode.OneWay})
            AddHandler Manager.TotalDivideUpdated, AddressOf .DivideChanged
            AddHandler Manager.EnableChanged, AddressOf .EnableChanged
        End With

        AddHandler Manager.PhaseLockedUpdated, AddressOf pld.EnableChanged
        AddHandler Manager.FreqLockedUpdated, AddressOf fld.EnableChanged
        AddHandler Manager.ClosedLoopUpdated, AddressOf control.EnableChanged

        dpll_state.SetBinding(TextBlock.TextProperty, New Binding("OperatingState") With {.Source = Manager, .Mode = BindingMode.OneWay})
        active_profile.SetBinding(TextBlock.TextProperty, New Binding("ActiveProfileDisplay") With {.Source = Manager, .Mode = BindingMode.OneWay})

    End Sub
    Public Overrides Sub SetFrequencyLimits(limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)
        With Me
            For Each profile As level_dpll_profile In profiles
                profile.SetFrequencyLimits(limits)
            Next
            With .sdm
                ' The sdm takes the system-clock VCO range, while each of its linked nets takes
                ' the APLL PFD range.
                ._fminimum = limits.min.sysclk.vco
                ._fmaximum = limits.max.sysclk.vco
                For Each nnet As net_generic In ._linkedgnets
                    nnet._fminimum = limits.min.apll.pfd
                    nnet._fmaximum = limits.max.apll.pfd
                Next

            End With
            With .control
                ._fminimum = limits.min.control
                ._fmaximum = limits.max.control
            End With
        End With
    End Sub
    Public Property Channel As UShort
        Get
            Return _chan
        End Get
        Set(value As UShort)
            _chan = value
            For Each profile As level_dpll_profile In profiles
                profile.Channel = _chan
            Next
            NotifyPropertyChanged("Channel")
        End Set
    End Property

    Public Property SelectedProfile As UShort
        Get
            ' Before any set, the field is Nothing, which converts to 0 here.
            Return _selected_profile
        End Get
        Set(value As UShort)
            _selected_profile = value
            For Each profile As level_dpll_profile In profiles
                profile.SelectedIndex = _selected_profile
            Next
            NotifyPropertyChanged("SelectedProfile")
        End Set
    End Property
End Class
