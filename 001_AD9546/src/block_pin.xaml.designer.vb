Partial Public Class block_pin

    '''<summary>
    '''MainCanvas Field
    '''</summary>
    Friend WithEvents MainCanvas As System.Windows.Controls.Canvas

End Class
