Imports AD9546.Components

Public Class block_divider_cascade_ref
    Inherits baseDivider

    Public _linkeddisplays As New List(Of net_display)
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)
        ' The divider here is display only, so it cannot be edited or focused.
        divEntry.IsReadOnly = True
        divEntry.Focusable = False
        divEntry.Cursor = System.Windows.Input.Cursors.Arrow
    End Sub

    Public Overrides Sub Frequency(_fin As Double, index As UInt16)
        ' Linked displays get the input frequency before the base divider handles it.
        For Each disp In _linkeddisplays
            disp.Frequency(_fin)
        Next
        MyBase.Frequency(_fin, index)
    End Sub
End Class
