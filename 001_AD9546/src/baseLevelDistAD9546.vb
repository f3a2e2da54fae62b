''' <summary>
''' Applies frequency limits to the base level, then passes the same limits to each AD9546 output
''' held in Outputs.
''' </summary>
Public Class baseLevelDistAD9546 : Inherits baseLevel
    Protected _outs As New List(Of level_out_ad9546)
    Overrides Sub SetFrequencyLimits(limits As FreqLim)
        MyBase.SetFrequencyLimits(limits)
        For Each l In _outs
            l.SetFrequencyLimits(limits)
        Next
    End Sub
    ReadOnly Property Outputs As List(Of level_out_ad9546)
        Get
            Return _outs
        End Get
    End Property
End Class
