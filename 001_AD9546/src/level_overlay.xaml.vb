' Constructor only builds the overlay view, with no extra wiring.
Partial Public Class level_overlay

    Sub New()
        InitializeComponent()
        RenderView()
    End Sub

End Class
