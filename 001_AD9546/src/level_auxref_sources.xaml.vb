' Shows up to four auxiliary reference sources, each with a detail panel and a summary, trimmed to
' the count in Globals.NumAuxRefs. The constructor fills Sources with only the existing slots and
' Summaries with all four, and makes clicks on esc or simple toggle the collapsed state.
' SetManager must follow: it gives each existing slot and summary its manager, hides the unused
' ones, and binds the AllDisabled notice to the manager.
Imports DortaTor.Common
Imports Clock.Components
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Media.Animation
Partial Public Class level_auxref_sources
    Inherits baseLevelExpanderUpdated

    Private Summaries As New List(Of SummaryRefSource)
    Private Sources As New List(Of level_source_auxref)
    Private Manager As InputSourcesManager
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        RenderView()
        Me.DataContext = Me
        For Each src In New level_source_auxref() {auxref0, auxref1, auxref2, auxref3}
            ' Reference slots the device lacks are left out, so later loops over Sources touch
            ' only existing ones.
            If src.AuxRefIndex < Globals.NumAuxRefs Then
                Sources.Add(src)
            End If
        Next
        Summaries = New List(Of SummaryRefSource) From {Aux0Summary, Aux1Summary, Aux2Summary, Aux3Summary}
        head.Title.Content = "Auxiliary References"
        setEmbeddedStyle()

        AddHandler esc.MouseLeftButtonDown, AddressOf Toggle_collapsed
        AddHandler simple.MouseLeftButtonDown, AddressOf Toggle_collapsed
        _linkedcnets = New List(Of Object)
    End Sub

    Public Overrides Sub SetManager(ByRef mgmt As BaseManager)
        MyBase.SetManager(mgmt)
        Manager = DirectCast(mgmt, InputSourcesManager)

        For i = 0 To Globals.NumAuxRefs - 1
            ' Index i pairs each Sources entry with Manager.AuxRefs(i); only the first NumAuxRefs
            ' summaries get a manager.
            Sources(i).SetManager(Manager.AuxRefs(i))
            Summaries(i).SetManager(Manager.AuxRefs(i))
        Next
        For Each src In New level_source_auxref() {auxref0, auxref1, auxref2, auxref3}
            If src.AuxRefIndex >= Globals.NumAuxRefs Then
                src.Visibility = System.Windows.Visibility.Collapsed
            End If
        Next
        ' Summaries still holds all four, so hiding goes by position: with NumAuxRefs = 2,
        ' Aux2Summary and Aux3Summary collapse.
        For i = 0 To Summaries.Count - 1
            If i >= Globals.NumAuxRefs Then
                Summaries(i).Visibility = System.Windows.Visibility.Collapsed
            End If
        Next
        ' Without digital references, the simple view gets a 100-unit top margin instead of none.
        If Manager.HasDigitalRefs Then
            simple.Margin = New Thickness(0, 0, 15, 0)
        Else
            simple.Margin = New Thickness(0, 100, 15, 0)
        End If
        ' AllDisabled visibility tracks the manager's AnyAuxRefEnabled through the
        ' DisableToCollapsedConverter resource.
        Dim vis = New Binding("AnyAuxRefEnabled") With {.Source = Manager, .Converter = Me.Resources.Item("DisableToCollapsedConverter")}
        AllDisabled.SetBinding(UIElement.VisibilityProperty, vis)

    End Sub

    Public Overrides Sub SetFrequencyLimits(limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)

        ' Only existing slots receive limits, since Sources omits the rest.
        For Each src In Sources
            src.SetFrequencyLimits(limits)
        Next
    End Sub
    Public Overrides Property Collapsed As Boolean
        Get
            Return MyBase.Collapsed
        End Get
        Set(value As Boolean)
            MyBase.Collapsed = value
            ' When collapsed, simple moves to z-index 0; when expanded, it drops to -1, behind its
            ' siblings.
            If Collapsed Then
                Panel.SetZIndex(simple, 0)
            Else
                Panel.SetZIndex(simple, -1)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copies the outline, inline and expander strokes onto head and esc so both use the same
    ''' colors.
    ''' </summary>
    Public Overridable Sub setEmbeddedStyle()
        head.setOutlineColor(outline.Stroke)
        esc.setOutlineColor(outline.Stroke)
        head.setInlineColor(inline.Stroke)
        esc.setInlineColor(inline.Stroke)
        head.setBorderColor(expander.Stroke)
        esc.setBorderColor(expander.Stroke)
    End Sub

End Class
