' Groups four reference-source editors and four summary views into one collapsible panel and
' connects them to a shared input-sources manager. After construction, SetManager must run to give
' each editor and summary its per-reference manager, size the summary panel's bottom margin and
' bind the all-disabled notice. SetFrequencyLimits then passes the limits on to the editors.
Imports System.ComponentModel.Composition
Imports Microsoft.Practices.Prism.Regions
Imports Microsoft.Practices.Prism.MefExtensions.Modularity
Imports System.ComponentModel
Imports AD9546.Components
Imports DortaTor.Hardware
Imports DortaTor
Imports DORMELIA.Symbols.ExpressionParser
Imports DORMELIA.Display
Imports System.Windows


Public Class level_ref_sources
    Inherits baseLevelExpanderUpdated

#Region "privates"

    Private Summaries As List(Of SummaryRefSource) = New List(Of SummaryRefSource)
    Private Sources As List(Of level_source_ref) = New List(Of level_source_ref)
    Dim Manager As InputSourcesManager

#End Region


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Me.RenderView()
        ' Add any initialization after the InitializeComponent() call.

        Me.DataContext = Me

        Me.Sources = New List(Of level_source_ref) From {Me.refa, Me.refaa, Me.refb, Me.refbb}
        ' Summaries are matched to Manager.Refs by list position, so this order must follow the
        ' Refs order.
        Me.Summaries = New List(Of SummaryRefSource) From {Me.RefASummary, Me.RefAASummary, Me.RefBSummary, Me.RefBBSummary}
        Me.head.Title.Content = "References"

        setEmbeddedStyle()

        ' Clicking either the escape header or the summary panel toggles the collapsed state.
        AddHandler esc.MouseLeftButtonDown, AddressOf Toggle_collapsed
        AddHandler simple.MouseLeftButtonDown, AddressOf Toggle_collapsed

        _linkedcnets = New List(Of Object)

    End Sub

#Region "Public Methods"

    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        ' The manager passed in is used as an InputSourcesManager for its Refs and reference
        ' flags.
        Me.Manager = mgmt
        For Each src As level_source_ref In Me.Sources
            ' Each editor picks its manager by its own Index, so list order does not matter here.
            src.SetManager(Me.Manager.Refs(src.Index))
        Next
        For i = 0 To Me.Summaries.Count - 1
            Me.Summaries(i).SetManager(Manager.Refs(i))
        Next
        ' The bottom margin grows by 100 for each extra reference group present. For example, aux
        ' and digital give 200, either one alone gives 100, and neither gives 0.
        If Manager.HasAuxRefs Then
            If Me.Manager.HasDigitalRefs Then
                simple.Margin = New Thickness(0.0, 0.0, 15.0, 200.0)
            Else
                simple.Margin = New Thickness(0.0, 0.0, 15.0, 100.0)
            End If
        Else
            If Me.Manager.HasDigitalRefs Then
                simple.Margin = New Thickness(0.0, 0.0, 15.0, 100.0)
            Else
                simple.Margin = New Thickness(0.0, 0.0, 15.0, 0.0)
            End If
        End If

        ' The all-disabled notice shows or collapses as Manager.AnyRefEnabled changes.
        Dim b As New System.Windows.Data.Binding("AnyRefEnabled")
        b.Source = Me.Manager
        b.Converter = Me.Resources("DisableToCollapsedConverter")
        AllDisabled.SetBinding(VisibilityProperty, b)

    End Sub
    Public Overrides Sub SetFrequencyLimits(ByVal limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)
        For Each src As level_source_ref In Me.Sources
            src.SetFrequencyLimits(limits)
        Next
    End Sub

    Public Overridable Sub setEmbeddedStyle()
        head.setOutlineColor(outline.Stroke)
        esc.setOutlineColor(outline.Stroke)

        head.setInlineColor(inline.Stroke)
        esc.setInlineColor(inline.Stroke)

        head.setBorderColor(expander.Stroke)
        esc.setBorderColor(expander.Stroke)
    End Sub

#End Region

#Region "Properties"

    Public Overrides Property Collapsed As Boolean
        Get
            Return MyBase.Collapsed
        End Get
        Set(value As Boolean)
            MyBase.Collapsed = value
            ' When collapsed, the summary panel is raised to z-index 0. When expanded, it drops to
            ' -1, behind the expanded content.
            If Collapsed Then
                System.Windows.Controls.Panel.SetZIndex(Me.simple, 0)
            Else
                System.Windows.Controls.Panel.SetZIndex(Me.simple, -1)
            End If
        End Set
    End Property

#End Region


End Class
