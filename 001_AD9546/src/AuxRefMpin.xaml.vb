Public Class block_auxRefMpin
    Inherits baseBlock


    Public _outenableBfs As String() = {}
    Public _controlBfs As String() = {}

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        RenderView(MainCanvas)
        ' Leaves _powerbf as an empty array, not Nothing.
        ReDim _powerbf(-1)
    End Sub



End Class
