Imports System.Windows

''' <summary>
''' Fractional divider block drawn on MainCanvas, shown without any caption text.
''' </summary>
Public Class block_divider_fractional
    Inherits baseDividerFractional

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

        ' These run after RenderView, so the block shows no title, N, F or M text.
        lbl_title.Content = ""
        lbl_n.Content = ""
        lbl_f.Content = ""
        lbl_m.Content = ""

    End Sub

End Class
