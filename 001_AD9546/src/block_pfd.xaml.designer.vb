Partial Public Class block_pfd

    '''<summary>
    '''MainCanvas Field
    '''</summary>
    Friend WithEvents MainCanvas As System.Windows.Controls.Canvas
End Class
