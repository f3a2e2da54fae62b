' Base WPF control for wizard blocks. RenderView binds the control to its canvas, sets an arrow
' cursor and removes tooltip delays, while Update_Size copies the stored width and height onto
' that canvas.
Imports System.Windows
Imports System.Windows.Controls
Public Class baseWizControl
    Inherits UserControl
    Dim WithEvents dcw As DevCommWrapper = MainWindow.dcw
    Public MainGrid As New Grid 'Other user components should add to this grid. 
    Protected CanvasRef As Canvas
    Protected _ctrlh As Double = 30
    Protected _ctrlw As Double = 100

    Protected Overridable Sub RenderView(ByVal cv As Canvas)
        Me.Cursor = Input.Cursors.Arrow
        CanvasRef = cv

        ToolTipService.SetInitialShowDelay(Me, 0)
        ToolTipService.SetBetweenShowDelay(Me, 0)
    End Sub
    ''' <summary>
    ''' CanvasRef is Nothing until RenderView runs, and _width and _height only store values, so
    ''' call this after both.
    ''' </summary>
    Protected Overridable Sub Update_Size()
        CanvasRef.Width = _ctrlw
        CanvasRef.Height = _ctrlh

    End Sub
    Overridable Property _width As Double
        Get
            Return _ctrlw
        End Get
        Set(value As Double)
            _ctrlw = value
        End Set
    End Property
    Overridable Property _height As Double
        Get
            Return _ctrlh
        End Get
        Set(value As Double)
            _ctrlh = value
        End Set
    End Property

End Class
