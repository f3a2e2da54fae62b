Imports System.Windows.Markup
Imports System.Windows.Media.Animation

''' <summary>
''' Interaction logic for block_mux_2to1.xaml
''' </summary>
Partial Public Class block_mux_2to1
    Inherits baseMux

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' _net_io_lindex is the last input index, so this mux has inputs 0 and 1.
        _net_io_lindex = 1

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)
    End Sub

End Class
