''' <summary>
''' Channel 1 distribution panel. Its outputs are keyed by their XAML x:Name.
''' </summary>
Public Class pywiz_dist1
    Inherits pywiz_distribution

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _children.Add(Out1A.Name, Out1A)
        _children.Add(Out1B.Name, Out1B)

    End Sub
End Class
