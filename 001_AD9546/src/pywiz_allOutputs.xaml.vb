''' <summary>
''' Holds the Dist0 and Dist1 panels as child panels, keyed by their element names.
''' </summary>
Public Class pywiz_allOutputs : Inherits base_pywiz
    Sub New()
        InitializeComponent()
        'Add children
        _children.Add(Me.Dist0.Name, Me.Dist0)
        _children.Add(Me.Dist1.Name, Me.Dist1)
    End Sub
End Class
