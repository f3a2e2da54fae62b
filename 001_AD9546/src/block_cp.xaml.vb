Imports Clock.Components
Imports System.Windows
Imports System.Windows.Controls
Imports DortaTor.Common
Imports vb = Microsoft.VisualBasic

''' <summary>
''' Synthesizer CP
''' </summary>
Partial Public Class block_cp
    Inherits baseCp

#Region "Constructor"
    ''' <summary>
    ''' Charge-pump block: all behaviour comes from baseCp, and this only renders onto its canvas.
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
