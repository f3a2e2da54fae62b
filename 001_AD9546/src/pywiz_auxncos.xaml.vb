''' <summary>
''' Holds the AuxNCO0 and AuxNCO1 panels as child panels, keyed by their element names.
''' </summary>
Public Class pywiz_auxncos : Inherits base_pywiz
    Sub New()
        InitializeComponent()
        'Add children
        _children.Add(Me.AuxNCO0.Name, Me.AuxNCO0)
        _children.Add(Me.AuxNCO1.Name, Me.AuxNCO1)
    End Sub
End Class
