''' <summary>
''' Adds no members of its own and inherits all its behaviour from baseMux.
''' </summary>
Public Class block_mux_sys_ref
    Inherits baseMux
End Class
