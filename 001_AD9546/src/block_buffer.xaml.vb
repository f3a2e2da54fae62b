Option Strict On
Option Explicit On
Option Infer On

Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports DortaTor.Devices.RegisterControls
Imports DortaTor.Devices.MemoryMap

Public Class block_buffer
    Inherits baseBuffer

    ''' <summary>
    ''' RenderView must follow InitializeComponent, which creates MainCanvas from the XAML.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

    End Sub
End Class
