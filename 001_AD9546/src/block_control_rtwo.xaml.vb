Imports System
Imports Clock.Components
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Synthesizer dpll control
''' </summary>
Partial Public Class block_control_rtwo
    Inherits baseControl

#Region "Constructor"
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ' Unique Objects
        Me.RenderView(Me.MainCanvas)

        ' Hidden after RenderView, so this block shows no arrow.
        Me.arrow.Visibility = Windows.Visibility.Hidden
    End Sub
#End Region
End Class
