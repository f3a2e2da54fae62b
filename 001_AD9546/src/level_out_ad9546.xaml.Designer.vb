Option Strict On
Option Explicit On


''''<summary>
'''level_out_ad9546 
'''</summary>
Partial Public Class level_out_ad9546
    
    '''<summary>
    '''net_qa Name field
    '''</summary>
    Friend WithEvents net_qa As Global.AD9546.net_generic
    
    '''<summary>
    '''buffer0 Name field
    '''</summary>
    Friend WithEvents buffer0 As Global.AD9546.block_buffer_out_ad9546
    
    '''<summary>
    '''modulator Name field
    '''</summary>
    Friend WithEvents modulator As Global.AD9546.block_divider
    
    '''<summary>
    '''qa Name field
    '''</summary>
    Friend WithEvents qa As Global.AD9546.block_divider_out_ad9546
    
    '''<summary>
    '''qaUntagged Name field
    '''</summary>
    Friend WithEvents qaUntagged As Global.AD9546.block_divider
    
    '''<summary>
    '''output Name field
    '''</summary>
    Friend WithEvents output As Global.AD9546.level_display_embedded
End Class
