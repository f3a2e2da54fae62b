''' <summary>
''' Channel 0 distribution panel. Its outputs are keyed by their XAML x:Name.
''' </summary>
Public Class pywiz_dist0
    Inherits pywiz_distribution

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _children.Add(Out0A.Name, Out0A)
        _children.Add(Out0B.Name, Out0B)
        _children.Add(Out0C.Name, Out0C)

    End Sub
End Class
