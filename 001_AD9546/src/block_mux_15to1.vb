Imports System.Windows
Imports System.Windows.Controls

Partial Public Class block_mux_15to1
    Inherits baseMux

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Indices 0 through 14 give fifteen inputs, and all of them are range-checked.
        Me._net_io_lindex = 14 'initialize the last index for the wave file - could be > for different block types

        Me.RenderView(Me.MainCanvas)

    End Sub
End Class
