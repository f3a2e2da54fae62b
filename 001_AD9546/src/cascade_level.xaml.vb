' Holds the six cascade reference profile panels and fans setup out to them. The constructor links
' each panel's first net into this container, and links each panel's divider to the
' inactive-profile mux input at that panel's Index. SetManager gives each panel the manager
' profile at the same Index and subscribes to inactive-profile changes, which are then pushed to
' every panel.
Partial Public Class level_source_cascade
    Inherits levelSourceContainer
    Public profiles As New List(Of level_dpll_cascade_ref)
    Dim Manager As DpllManager


    Sub New()
        InitializeComponent()

        profiles = New List(Of level_dpll_cascade_ref) From {
            Me.profile0,
            Me.profile1,
            Me.profile2,
            Me.profile3,
            Me.profile4,
            Me.profile5
        }

        For Each l As level_dpll_cascade_ref In profiles
            Me._linkedcnets.Add(l.net_io(0))
            l.divide._linkedcnets.Add(Me.mux_inactive_profile.net_io(l.Index))
        Next
    End Sub

    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        Manager = mgmt

        For Each l As level_dpll_cascade_ref In profiles
            l.SetManager(Manager.Profiles(l.Index))
        Next
        AddHandler Manager.InactiveProfileUpdated, AddressOf Me.InactiveProfileUpdated
    End Sub

    Public Overrides Sub SetFrequencyLimits(ByVal limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)

        For Each l As level_dpll_cascade_ref In profiles
            l.SetFrequencyLimits(limits)
        Next
    End Sub

    Public Sub InactiveProfileUpdated(ByVal value As UShort)
        For Each profile As level_dpll_cascade_ref In Me.profiles
            ' Every panel gets the same value, so all six show one shared inactive-profile
            ' selection.
            profile.SelectedIndex = value
        Next
    End Sub
End Class
