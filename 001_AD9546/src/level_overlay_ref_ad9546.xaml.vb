Partial Public Class level_overlay_ref_ad9546
    Inherits AD9546.baseLevel

    ''' <summary>
    ''' This overlay only renders and links no nets or children.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView()

    End Sub

End Class
