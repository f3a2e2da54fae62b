' Maps a displayed divide value to one bitfield, picked by _sel from _dividebfs, and back; with
' _divoffset set, a stored 3 reads as 4 and writing 4 stores 3.
Imports System.Windows

Public Class block_divider_embedded
    Inherits baseDividerEmbedded

    ''' <summary>
    ''' Both conversion methods index _dividebfs with this, so changing it switches the bitfield
    ''' used.
    ''' </summary>
    Public _sel As Integer = &H0

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)

    End Sub

    Public Overrides Function bitfield_to_divide() As Object
        Dim divval As Double = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(_sel))

        If _divoffset = True Then
            divval += 1
        End If

        Return divval
    End Function

    Public Overrides Sub divide_to_bitfield(ByVal val As Double)
        If _divoffset = True Then
            val -= 1
        End If

        DevCommWrapper.SetBitfield(_dividebfs(_sel), Hex(val))
    End Sub

End Class
