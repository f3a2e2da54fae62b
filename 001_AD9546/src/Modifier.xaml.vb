Public Class block_div2
    Inherits baseDoubler


    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        _symbol = "/"c
        RenderView(MainCanvas)
    End Sub

    ''' <summary>
    ''' Output is the selected input frequency over the set value, e.g. 100 / 4 gives 25.
    ''' </summary>
    Protected Overrides Function Fout() As Double
        Return _frequency(_index) / _divVal
    End Function
End Class
