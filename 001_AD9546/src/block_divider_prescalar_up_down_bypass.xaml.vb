Imports System.Windows

''' <summary>
''' Prescaler up/down bypass divider block drawn onto the MainCanvas from XAML.
''' </summary>
Public Class block_divider_prescalar_up_down_bypass
    Inherits baseDividerPreUpDownBypass

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

    End Sub

End Class
