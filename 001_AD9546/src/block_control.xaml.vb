Imports Clock.Components
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Synthesizer control
''' </summary>
Partial Public Class block_control
    Inherits baseControl

#Region "Constructor"
    ''' <summary>
    ''' All behaviour comes from baseControl; this only renders onto its canvas.
    ''' </summary>
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ' Unique Objects
        Me.RenderView(Me.MainCanvas)
    End Sub
#End Region
End Class
