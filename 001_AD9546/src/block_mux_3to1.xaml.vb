Imports System.Windows.Markup
Imports System.Windows.Media.Animation

''' <summary>
''' Interaction logic for block_mux_3to1.xaml
''' </summary>
Partial Public Class block_mux_3to1
    Inherits baseMux

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' _net_io_lindex is the last input index, so inputs run 0 to 2.
        _net_io_lindex = 2
        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)
    End Sub
End Class
