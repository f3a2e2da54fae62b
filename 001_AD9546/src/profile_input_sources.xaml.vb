' Expander level for the input reference sources: it always holds the References child, and adds
' AuxRefs and DigitalRefs only when Globals reports them. Child_Clicked makes the children act as
' an accordion. SetManager passes one manager to every child and sizes the container to the groups
' present. The Collapsed property reports and drives the state of all children together.
Partial Public Class level_input_sources
    Inherits baseLevelExpanderUpdated
    Dim Manager As InputSourcesManager
    Public Event Expanding()


    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView()

        ' References is always present and the optional groups follow it, so Children is ordered
        ' References, AuxRefs, DigitalRefs.
        Dim levels As New List(Of baseLevelExpanderUpdated) From {References}
        If Globals.HasAuxRefs Then levels.Add(AuxRefs)
        If Globals.HasDigitalRefs() Then levels.Add(DigitalRefs)

        For Each child As baseLevelExpanderUpdated In levels
            Children.Add(child)
            AddHandler child.Clicked, AddressOf Child_Clicked
        Next

        ' Maps the settings button to a child-window key; this is registered before
        ' InitializeChildWindowBehavior runs at the end of SetManager.
        ChildWindowDictionary.Add(btn_settings, "refs_0_period_refs_settings")
    End Sub

    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        Manager = mgmt

        For Each child As baseLevelExpanderUpdated In Children
            child.SetManager(Manager)
        Next

        ' Height is 160 plus 100 for each optional group present: both groups give 360, either one
        ' alone gives 260, and neither gives 160.
        If Manager.HasAuxRefs Then
            If Manager.HasDigitalRefs Then
                Me.Container.Height = 360
            Else
                Me.Container.Height = 260
            End If
        Else
            If Manager.HasDigitalRefs Then
                Me.Container.Height = 260
            Else
                Me.Container.Height = 160
            End If
        End If

        ' OneTime bindings read the flags only once, so the aux and digital groups are collapsed
        ' out of view when the manager lacks them.
        Dim auxRefsVisibilityBinding As New Data.Binding("HasAuxRefs") With {.Source = Manager, .Converter = Resources("EnableToCollapsedConverter"), .Mode = Data.BindingMode.OneTime}

        Me.AuxRefs.SetBinding(VisibilityProperty, auxRefsVisibilityBinding)

        Dim digitalRefsVisibilityBinding As New Data.Binding("HasDigitalRefs") With {.Source = Manager, .Converter = Resources("EnableToCollapsedConverter"), .Mode = Data.BindingMode.OneTime}

        Me.DigitalRefs.SetBinding(VisibilityProperty, digitalRefsVisibilityBinding)
        Me.InitializeChildWindowBehavior()
    End Sub

    Public Overrides Sub SetFrequencyLimits(ByVal limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)

        Me.References.SetFrequencyLimits(limits)
        If Globals.HasAuxRefs Then Me.AuxRefs.SetFrequencyLimits(limits)
        If Globals.HasDigitalRefs() Then Me.DigitalRefs.SetFrequencyLimits(limits)
    End Sub

    Public Overrides Property Collapsed As Boolean
        Get
            Dim allCollapsed As Boolean = True
            For Each child As baseLevelExpanderUpdated In Children
                ' Stays True only when every child is collapsed; with no children the result is
                ' True.
                allCollapsed = allCollapsed And child.Collapsed
            Next
            Return allCollapsed
        End Get
        Set(value As Boolean)
            ' Setting False expands no child; only the base flag changes.
            If value Then Collapse_All()
            MyBase.Collapsed = value
        End Set
    End Property

    Public Sub Collapse_All()
        For Each child As baseLevelExpanderUpdated In Children
            child.Collapsed = True
        Next
    End Sub

    Public Sub Child_Clicked(ByRef sender As baseLevelExpanderUpdated)
        ' Clicking a collapsed child collapses all children, raises Expanding, and then the toggle
        ' below expands the clicked one, so it is left as the only open child. Clicking an open
        ' child just collapses it.
        If sender.Collapsed Then
            Collapse_All()
            RaiseEvent Expanding()
        End If
        sender.Collapsed = Not sender.Collapsed
    End Sub
End Class
