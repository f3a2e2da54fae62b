''' <summary>
''' Holds two IUTS panels, registered under their XAML names Iuts0 and Iuts1.
''' </summary>
Public Class pywiz_digclk_sources
    Inherits base_pywiz

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _children.Add(Iuts0.Name, Iuts0)
        _children.Add(Iuts1.Name, Iuts1)

    End Sub
End Class
