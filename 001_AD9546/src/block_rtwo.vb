''' <summary>
''' Declares no members, so its behaviour comes entirely from baseOsc.
''' </summary>
Public Class block_rtwo
    Inherits baseOsc
End Class
