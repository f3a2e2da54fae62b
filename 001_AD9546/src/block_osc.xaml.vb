' Oscillator block that renders into its canvas and passes each frequency update to the linked
' display at that index before the base handling runs.
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class block_osc
    Inherits baseOsc


    Public _linkeddisplays() As net_display


    Public Sub New()
        InitializeComponent()

        Me.RenderView(MainCanvas)


    End Sub

    Public Overrides Sub Frequency(ByVal _fin As Double, ByVal index As UInt16)
        Try
            _linkeddisplays(index).Frequency(_fin)
        Catch ex As Exception

        End Try
        MyBase.Frequency(_fin, index)
    End Sub

End Class
