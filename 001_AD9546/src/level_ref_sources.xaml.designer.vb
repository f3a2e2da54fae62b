'''<summary>
'''level_ref_sources
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class level_ref_sources
    Inherits baseLevelExpanderUpdated
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''expander Name Field
    '''</summary>
    Friend WithEvents expander As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''inline Name Field
    '''</summary>
    Friend WithEvents inline As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''ContentPanel Name Field
    '''</summary>
    Friend WithEvents ContentPanel As System.Windows.Controls.StackPanel
    
    '''<summary>
    '''refa Name Field
    '''</summary>
    Friend WithEvents refa As level_source_ref
    
    '''<summary>
    '''refaa Name Field
    '''</summary>
    Friend WithEvents refaa As level_source_ref
    
    '''<summary>
    '''refb Name Field
    '''</summary>
    Friend WithEvents refb As level_source_ref
    
    '''<summary>
    '''refbb Name Field
    '''</summary>
    Friend WithEvents refbb As level_source_ref
    
    '''<summary>
    '''esc Name Field
    '''</summary>
    Friend WithEvents esc As itemEsc
    
    '''<summary>
    '''outline Name Field
    '''</summary>
    Friend WithEvents outline As System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''head Name Field
    '''</summary>
    Friend WithEvents head As itemHeader
    
    '''<summary>
    '''simple Name Field
    '''</summary>
    Friend WithEvents simple As System.Windows.Controls.GroupBox
    
    '''<summary>
    '''AllDisabled Name Field
    '''</summary>
    Friend WithEvents AllDisabled As System.Windows.Controls.Label
    
    '''<summary>
    '''RefASummary Name Field
    '''</summary>
    Friend WithEvents RefASummary As SummaryRefSource
    
    '''<summary>
    '''RefAASummary Name Field
    '''</summary>
    Friend WithEvents RefAASummary As SummaryRefSource
    
    '''<summary>
    '''RefBSummary Name Field
    '''</summary>
    Friend WithEvents RefBSummary As SummaryRefSource
    
    '''<summary>
    '''RefBBSummary Name Field
    '''</summary>
    Friend WithEvents RefBBSummary As SummaryRefSource
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/AD9546;component/level_ref_sources.xaml", System.UriKind.Relative)
        
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.expander = CType(target,System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 2) Then
            Me.inline = CType(target,System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 3) Then
            Me.ContentPanel = CType(target,System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 4) Then
            Me.refa = CType(target,level_source_ref)
            Return
        End If
        If (connectionId = 5) Then
            Me.refaa = CType(target,level_source_ref)
            Return
        End If
        If (connectionId = 6) Then
            Me.refb = CType(target,level_source_ref)
            Return
        End If
        If (connectionId = 7) Then
            Me.refbb = CType(target,level_source_ref)
            Return
        End If
        If (connectionId = 8) Then
            Me.esc = CType(target,itemEsc)
            Return
        End If
        If (connectionId = 9) Then
            Me.outline = CType(target,System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 10) Then
            Me.head = CType(target,itemHeader)
            Return
        End If
        If (connectionId = 11) Then
            Me.simple = CType(target,System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 12) Then
            Me.AllDisabled = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 13) Then
            Me.RefASummary = CType(target,SummaryRefSource)
            Return
        End If
        If (connectionId = 14) Then
            Me.RefAASummary = CType(target,SummaryRefSource)
            Return
        End If
        If (connectionId = 15) Then
            Me.RefBSummary = CType(target,SummaryRefSource)
            Return
        End If
        If (connectionId = 16) Then
            Me.RefBBSummary = CType(target,SummaryRefSource)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
