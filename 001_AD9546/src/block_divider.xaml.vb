Imports System.Windows
Imports System.Windows.Controls

Public Class block_divider
    Inherits baseDivider


    Sub New()
        InitializeComponent()
        ' InitializeComponent must run first, since it creates MainCanvas.
        RenderView(MainCanvas)
    End Sub


End Class
