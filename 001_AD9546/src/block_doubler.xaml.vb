Imports System.Windows

''' <summary>
''' Doubler block, drawn onto the MainCanvas declared in the XAML.
''' </summary>
Public Class block_doubler
    Inherits baseDoubler

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

    End Sub

End Class
