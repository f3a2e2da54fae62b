' Rectangle block that shows a centred label made of "IUTS " and an index number. The
' constructor's RenderView adds the label to MainGrid, Update_fill gives the label the fgstroke
' colour, and setting Index rewrites the label text.
Imports System.Windows.Controls
Imports System.Windows
''' <summary>
''' Interaction logic for block_iuts.xaml
''' </summary>
''' <remarks></remarks>
Public Class block_iuts
    Inherits baseRect
    Protected _text As String = "IUTS "
    Protected textDisplay As New Controls.Label
    Dim _iutsIndex As UInt16 = 0

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)
    End Sub
    Protected Overrides Sub RenderView(ByVal cv As Canvas)
        MyBase.RenderView(cv)
        textDisplay.FontSize = 12
        textDisplay.HorizontalAlignment = Windows.HorizontalAlignment.Center
        textDisplay.VerticalAlignment = Windows.VerticalAlignment.Center
        textDisplay.HorizontalContentAlignment = Windows.HorizontalAlignment.Center
        textDisplay.VerticalContentAlignment = Windows.VerticalAlignment.Center

        ' Until Index is set, the label shows "IUTS " with no number; setting Index to 2 makes it
        ' "IUTS 2".
        textDisplay.Content = _text

        MainGrid.Children.Add(textDisplay)
        textDisplay.Cursor = Input.Cursors.Arrow
    End Sub
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        textDisplay.Foreground = fgstroke
    End Sub

    ''' <summary>
    ''' Setting the same value again still rewrites the label.
    ''' </summary>
    Public Property Index As UInt16
        Get
            Return _iutsIndex
        End Get
        Set(value As UInt16)
            _iutsIndex = value
            textDisplay.Content = _text & _iutsIndex.ToString
        End Set
    End Property
End Class
