Imports System.Windows
Imports System.Windows.Controls

Public Class block_divider
    Inherits baseDivider


    Sub New()
        InitializeComponent()
        ' InitializeComponent must run first, since it creates MainCanvas.
        RenderView(MainCanvas)
    End Sub

    ''' <summary>
    ''' The layout point the block centres on, bound from a neighbouring net in the layout.
    ''' </summary>
    Public Shared ReadOnly CenterProperty As DependencyProperty = DependencyProperty.Register("Center", GetType(Point), GetType(block_divider))
    Public Property Center As Point
        Get
            Return CType(GetValue(CenterProperty), Point)
        End Get
        Set(value As Point)
            SetValue(CenterProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Format of the name the manager knows this divider by, e.g. "Out{0:D1}".
    ''' </summary>
    Public Property ManagerFormat As String


End Class
