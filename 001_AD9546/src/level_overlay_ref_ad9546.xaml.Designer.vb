Option Strict On
Option Explicit On


''''<summary>
'''level_overlay_ref_ad9546 
'''</summary>
Partial Public Class level_overlay_ref_ad9546
End Class
