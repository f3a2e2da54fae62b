' A WPF expander panel headed "Digital References" that holds two aux NCO source controls and two
' IUTS source controls, each paired with a summary view. The constructor collects the XAML-named
' children and summaries into lists and lets clicks on esc or Simple toggle the collapsed state.
' SetManager must run before the panel is useful: it hands each child and its summary the
' sub-manager at the child's index, or collapses both when the feature is absent.
' SetFrequencyLimits then passes limits down to the children.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class level_digital_sources
    Inherits baseLevelExpanderUpdated
    Dim AuxNcoSummaries As New List(Of SummaryAuxNco) 'have to define in thread context
    Dim IutsSummaries As New List(Of SummaryIuts) 'have to define in thread context
    Dim AuxNcos As New List(Of level_source_auxnco)
    Dim Iuts As New List(Of level_source_iuts)

    Dim Manager As InputSourcesManager
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        RenderView()
        Me.DataContext = Me
        ' The lists are built after InitializeComponent, because the named child fields are filled
        ' in by that call.
        AuxNcos = New List(Of level_source_auxnco) From {Me.auxnco0, Me.auxnco1}
        Iuts = New List(Of level_source_iuts) From {Me.iuts0, iuts1}
        Me.head.Title.Content = "Digital References"
        setEmbeddedStyle()
        AuxNcoSummaries = New List(Of SummaryAuxNco) From {AuxNco0Summary, AuxNco1Summary}
        IutsSummaries = New List(Of SummaryIuts) From {Iuts0Summary, Iuts1Summary}
        AddHandler (esc.MouseLeftButtonDown), AddressOf Toggle_collapsed
        _linkedcnets = New List(Of Object)
        AddHandler (Simple.MouseLeftButtonDown), AddressOf Toggle_collapsed
    End Sub
    Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        Manager = mgmt
        For Each auxnco In AuxNcos
            If HasAuxNcos Then
                auxnco.SetManager(Manager.AuxNcos(auxnco.AuxNcoIndex))
                ' The summary is picked by the child's own AuxNcoIndex, not by its position in the
                ' list, so each index must be 0 or 1 to match the two summaries.
                AuxNcoSummaries(auxnco.AuxNcoIndex).SetManager(Manager.AuxNcos(auxnco.AuxNcoIndex))
            Else
                auxnco.Visibility = Windows.Visibility.Collapsed
                AuxNcoSummaries(auxnco.AuxNcoIndex).Visibility = Windows.Visibility.Collapsed
            End If
        Next

        For Each iut In Iuts
            If HasDigitizedClocking Then
                iut.SetManager(Manager.Iuts(iut.IutsIndex))
                IutsSummaries(iut.IutsIndex).SetManager(Manager.Iuts(iut.IutsIndex))
            Else
                iut.Visibility = Windows.Visibility.Collapsed
                IutsSummaries(iut.IutsIndex).Visibility = Windows.Visibility.Collapsed
            End If
        Next
        ' Simple's top margin is 200 when aux refs exist and 100 otherwise.
        If Manager.HasAuxRefs Then
            Me.Simple.Margin = New Thickness(0, 200, 15, 0)
        Else
            Me.Simple.Margin = New Thickness(0, 100, 15, 0)
        End If
        ' The binding is made here because its source, the manager, is only known at this point.
        Dim bind1 = New Data.Binding("AnyDigitalRefEnabled")
        bind1.Source = Manager
        bind1.Converter = Me.Resources("DisableToCollapsedConverter")
        Me.AllDisabled.SetBinding(Label.VisibilityProperty, bind1)

    End Sub

    Public Overrides Sub SetFrequencyLimits(limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)

        ' The same feature checks as in SetManager decide which children get the limits.
        If HasAuxNcos Then
            For Each auxnco In AuxNcos
                auxnco.SetFrequencyLimits(limits)
            Next
        End If
        If HasDigitizedClocking Then
            For Each iut In Iuts
                iut.SetFrequencyLimits(limits)
            Next
        End If

    End Sub

    Public Overridable Sub setEmbeddedStyle()
        Me.head.setOutlineColor(Me.outline.Stroke)
        Me.esc.setOutlineColor(Me.outline.Stroke)
        Me.head.setInlineColor(Me.inline.Stroke)
        Me.esc.setInlineColor(Me.inline.Stroke)
        Me.head.setBorderColor(Me.expander.Stroke)
        Me.esc.setBorderColor(Me.expander.Stroke)
    End Sub

    Public Overrides Property Collapsed As Boolean
        Get
            Return MyBase.Collapsed
        End Get
        Set(value As Boolean)
            MyBase.Collapsed = value
            ' Simple moves to z-index 0 when collapsed and to -1 when expanded, which places it
            ' behind siblings at the default z-index of 0.
            If Collapsed Then
                Panel.SetZIndex(Simple, 0)
            Else
                Panel.SetZIndex(Simple, -1)
            End If
        End Set
    End Property
End Class
