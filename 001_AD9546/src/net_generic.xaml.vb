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
End Class
