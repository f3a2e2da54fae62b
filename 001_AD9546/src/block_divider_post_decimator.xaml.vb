Imports System.Windows

''' <summary>
''' Two chained divide registers shown as one divide value.
''' </summary>
Public Class block_divider_post_decimator
    Inherits baseDivider

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

    End Sub

    ''' <summary>
    ''' The displayed divide is the product of both stages, e.g. registers 2 and 0 with the offset
    ''' give 3 * 1 = 3.
    ''' </summary>
    Public Overrides Function bitfield_to_divide() As Object
        Dim div0val As Double = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(0))           ' AuxDAC divide
        Dim div1val As Double = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(1))           ' SysClk divide
        If _divoffset = True Then
            div0val += 1
            div1val += 1
        End If

        Return div0val * div1val
    End Function

    ''' <summary>
    ''' The whole divide goes to the first stage and the second stage is forced to one.
    ''' </summary>
    Public Overrides Sub divide_to_bitfield(ByVal val As Double)

        Dim div0val As Double = val                                             ' AuxDAC divide
        Dim div1val As Double = 1                                               ' SysClk divide

        If _divoffset = True Then
            div0val -= 1
            div1val -= 1
        End If

        DevCommWrapper.SetBitfield(_dividebfs(0), Hex(div0val))
        DevCommWrapper.SetBitfield(_dividebfs(1), Hex(div1val))
    End Sub

End Class
