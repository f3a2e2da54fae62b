''' <summary>
''' Exposes three public parameterless subroutines, each with an empty body, sharing no state.
''' </summary>
Public Class IntDelaySkewEqualization
    Public Sub GetCurrentConfiguration()
    End Sub
    Public Sub ExecuteDeskew()
    End Sub
    Public Sub TransferOffsetValues()
    End Sub
End Class
