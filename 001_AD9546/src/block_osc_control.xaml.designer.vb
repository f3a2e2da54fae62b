Partial Public Class block_osc_control
    
    '''<summary>
    '''MainCanvas Field
    '''</summary>
    Friend WithEvents MainCanvas As System.Windows.Controls.Canvas    
End Class
