Imports System.Windows.Controls

''' <summary>
''' Plain net using only the base rendering and behaviour.
''' </summary>
Public Class net_generic
    Inherits baseNet

#Region "constructor"


    Public Sub New()

        InitializeComponent()

        Me.RenderView(MainCanvas)

    End Sub

#End Region

    ''' <summary>
    ''' The stroke of the net while it is powered and not in error; black unless a style sets it.
    ''' </summary>
    Public Shared ReadOnly ColorProperty As DependencyProperty = DependencyProperty.Register("Color", GetType(Brush), GetType(net_generic), New PropertyMetadata(Brushes.Black, Sub(d, e) CType(d, net_generic).Update_fill()))
    Public Property Color As Brush
        Get
            Return CType(GetValue(ColorProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(ColorProperty, value)
        End Set
    End Property
    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        If _power And Not ErrorValue Then net.Stroke = Color
    End Sub
    ''' <summary>
    ''' The way the signal runs on this net as the layout gives it ("In" or "Out").
    ''' </summary>
    Public Property Direction As String
    ''' <summary>
    ''' The layout point the net centres on, bound from the block it leads to.
    ''' </summary>
    Public Shared ReadOnly CenterProperty As DependencyProperty = DependencyProperty.Register("Center", GetType(Point), GetType(net_generic))
    Public Property Center As Point
        Get
            Return CType(GetValue(CenterProperty), Point)
        End Get
        Set(value As Point)
            SetValue(CenterProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The angle of the net in degrees.
    ''' </summary>
    Public Property Rotation As Double
        Get
            Return _angle
        End Get
        Set(value As Double)
            _angle = value
            rotate()
        End Set
    End Property
End Class
