' Constructor loads the markup so the named shapes exist.
Partial Public Class itemSourceBacking

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
