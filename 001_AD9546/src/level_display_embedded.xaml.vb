Imports System.Windows.Controls
Imports DortaTor.Common
Imports Clock.Components
Partial Public Class level_display_embedded
    Inherits baseLevel
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView()
        _childBlocks.Add(embedded)

        ' Pairs net 0 of carrier with net 0 of embedded; no other nets go in the list.
        _linkedcnets = New List(Of Object) From {carrier.net_io(0), embedded.net_io(0)}


    End Sub


End Class
