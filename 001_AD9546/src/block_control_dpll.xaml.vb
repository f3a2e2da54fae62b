Imports System
Imports Clock.Components
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Synthesizer DPLL Control to control DPLL_On and SYNC_Oneshot_Enable
''' </summary>
Partial Public Class block_control_dpll
    Inherits baseControl

#Region "Constructor"
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ' Unique Objects
        Me.RenderView(Me.MainCanvas)
    End Sub
#End Region

#Region "Methods"

    Protected Overrides Function bitfield_to_control() As Object
        Dim Sync_Oneshot_Enable As Boolean
        Dim dpll_en As Boolean
        Try
            ' Index 0 holds the sync one-shot enable and index 1 the DPLL enable.
            Sync_Oneshot_Enable = CBool((DevCommWrapper.GetBitfieldValueBuffer(Me._controlbf(0))))
            dpll_en = CBool((DevCommWrapper.GetBitfieldValueBuffer(Me._controlbf(1))))
        Catch ex As IndexOutOfRangeException

            'Catches Exception when SYNC_ONESHOT_ENABLE bitfield is missing from _controlbf.
            Sync_Oneshot_Enable = Convert.ToBoolean(Me._controlstate And &H1)
            ' When _controlbf has fewer than two entries, both states come from bits 0 and 1 of
            ' the cached _controlstate.
            dpll_en = Convert.ToBoolean(Me._controlstate And &H2)
        End Try
        ' Returns True when either enable is set. Only when both are off is _controlstate
        ' rewritten, and it then always becomes zero.
        If Not (Sync_Oneshot_Enable Or dpll_en) Then
            Me._controlstate = CUShort(2 * Convert.ToInt16(Sync_Oneshot_Enable) + Convert.ToInt16(dpll_en))
            Return False
        Else
            Return True
        End If

    End Function

#End Region

End Class
