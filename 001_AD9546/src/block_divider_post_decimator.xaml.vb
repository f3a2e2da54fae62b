' Treats the divide as the product of two bitfields, _dividebfs(0) and _dividebfs(1), each with
' the same plus-one offset when _divoffset is set. Reading multiplies the decoded values; writing
' puts the whole value into the first field.
Imports System.Windows

Public Class block_divider_post_decimator
    Inherits baseDivider

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

    End Sub

    Public Overrides Function bitfield_to_divide() As Object
        Dim auxDacDivide As Double = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(0))      ' AuxDAC divide
        Dim sysClkDivide As Double = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(1))      ' SysClk divide
        If _divoffset = True Then
            auxDacDivide += 1
            sysClkDivide += 1
        End If

        ' With offset, stored 2 and 0 read as 3 times 1, giving 3.
        Return auxDacDivide * sysClkDivide
    End Function

    Public Overrides Sub divide_to_bitfield(ByVal val As Double)

        Dim auxDacDivide As Double = val                                        ' AuxDAC divide
        ' The second field is fixed at a divide of 1 (stored 0 with offset), so a later read
        ' returns val.
        Dim sysClkDivide As Double = 1                                          ' SysClk divide

        If _divoffset = True Then
            auxDacDivide -= 1
            sysClkDivide -= 1
        End If

        DevCommWrapper.SetBitfield(_dividebfs(0), Hex(auxDacDivide))
        DevCommWrapper.SetBitfield(_dividebfs(1), Hex(sysClkDivide))
    End Sub

End Class
