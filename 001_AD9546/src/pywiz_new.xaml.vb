' Minimal wizard page. Its constructor only builds the XAML, and each Init override and
' LoadOutputParameters defers to base_pywiz without registering any parameters.
Imports System.Windows

Partial Public Class pywiz_new
    Inherits base_pywiz

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub InitOutputParams()
        MyBase.InitOutputParams()
    End Sub

    Protected Overrides Sub InitInputParams()
        MyBase.InitInputParams()
    End Sub

    Protected Overrides Sub InitDisplayParams()
        MyBase.InitDisplayParams()
    End Sub

    Public Overrides Sub LoadOutputParameters()
        MyBase.LoadOutputParameters()
    End Sub

End Class
