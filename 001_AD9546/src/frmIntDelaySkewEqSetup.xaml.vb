''' <summary>
''' Holds no members, so it adds no behavior of its own.
''' </summary>
Public Class frmIntDelaySkewEqSetup

End Class
