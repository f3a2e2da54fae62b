''' <summary>
''' Designer-side part of the power-of-two divider block class.
''' </summary>
Class block_divider_exp
End Class
