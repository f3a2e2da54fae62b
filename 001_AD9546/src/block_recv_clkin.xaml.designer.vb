Partial Public Class block_recv_clkin

    '''<summary>
    '''MainCanvas Field
    '''</summary>
    Friend WithEvents MainCanvas As System.Windows.Controls.Canvas
End Class
