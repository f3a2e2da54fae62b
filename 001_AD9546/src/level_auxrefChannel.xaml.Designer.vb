Option Strict On
Option Explicit On


''''<summary>
'''level_auxrefChannel 
'''</summary>
Partial Public Class level_auxrefChannel
    
    '''<summary>
    '''recv Name field
    '''</summary>
    Friend WithEvents recv As Global.AD9546.level_overlay
    
    '''<summary>
    '''net Name field
    '''</summary>
    Friend WithEvents net As Global.AD9546.net_generic
    
    '''<summary>
    '''netp Name field
    '''</summary>
    Friend WithEvents netp As Global.AD9546.net_generic
    
    '''<summary>
    '''receiver Name field
    '''</summary>
    Friend WithEvents receiver As Global.AD9546.block_recv_auxref
    
    '''<summary>
    '''channel_divider Name field
    '''</summary>
    Friend WithEvents channel_divider As Global.AD9546.block_divider
    
    '''<summary>
    '''pin Name field
    '''</summary>
    Friend WithEvents pin As Global.AD9546.block_pin
    
    '''<summary>
    '''mpin Name field
    '''</summary>
    Friend WithEvents mpin As Global.AD9546.block_auxRefMpin
End Class
