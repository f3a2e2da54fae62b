Partial Public Class block_pin_se_diff
    
    '''<summary>
    '''MainCanvas Field
    '''</summary>
    Friend WithEvents MainCanvas As System.Windows.Controls.Canvas
End Class
