Imports System.Windows

''' <summary>
''' Up/down bypass divider block, drawn onto the MainCanvas declared in the XAML.
''' </summary>
Public Class block_divider_up_down_bypass
    Inherits baseDividerUpDownBypass

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

    End Sub

End Class
