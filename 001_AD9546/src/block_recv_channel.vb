''' <summary>
''' Contains no code of its own, so all behaviour comes from baseRecv.
''' </summary>
Public Class block_recv_channel
    Inherits baseRecv

End Class
