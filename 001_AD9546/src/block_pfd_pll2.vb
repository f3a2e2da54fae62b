''' <summary>
''' Declares no members of its own, so basePfd provides all of its behaviour.
''' </summary>
Public Class block_pfd_pll2
    Inherits basePfd

End Class
