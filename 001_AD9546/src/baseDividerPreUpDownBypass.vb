Imports System.Windows

''' <summary>
''' Pre-divider (aux) followed by a high/low stage. The ratio is aux × (high + low), or just aux
''' when bypass is set.
''' </summary>
Public Class baseDividerPreUpDownBypass
    Inherits baseDivider


    ''maximums
    Public _fmax(1) As Double

    'digital multiplier
    Protected pdiv As Double = 1.0

    Public Overrides Function bitfield_to_divide() As Object
        'dev_comm calls
        Dim bypass_ As Boolean = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(0)) <> 0 'bypass
        ' Each field is stored minus _divideoffset, so the offset is added back to get the real
        ' count.
        Dim high_ As Double = CDbl(DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(1))) + Convert.ToDouble(_divideoffset)
        Dim low_ As Double = CDbl(DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(2))) + Convert.ToDouble(_divideoffset)
        Dim aux_ As Double = CDbl(DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(3))) + Convert.ToDouble(_divideoffset)


        'set private pre divider
        pdiv = aux_

        'work out divisor
        If bypass_ Then
            Return aux_
        Else
            Return aux_ * (high_ + low_)
        End If

    End Function

    Public Overrides Sub divide_to_bitfield(val As Double)
        ' Bitfield events are off while several fields are written, and one change notification is
        ' sent at the end.
        _ViewModelEventManager.BitFieldEventsEnabled = 0

        'side loads
        Dim auxDivide As Double = 1
        Dim highLowDivide As Double = 0

        'factorise into divide by 1-6 and divide remainder
        For candidate As Double = 1 To 6
            ' The loop keeps the largest d from 1 to 6 that divides val with a quotient under 33.
            ' For example, 60 gives d=6 with remainder 10, while 200 finds no factor.
            If val Mod candidate = 0 And val / candidate < 33 Then
                auxDivide = candidate
                highLowDivide = val / candidate
            End If
        Next


        ' high = floor((rem − 2·offset)/2) and low = ceil of the same, so an odd remainder is
        ' split unevenly. With offset 0, a remainder of 7 gives 3 and 4.
        If highLowDivide <> 0 Then
            'divide by 1/2 case
            If highLowDivide = 1 Then
                DevCommWrapper.SetBitfield(_dividebfs(0), Hex(1)) 'bypass
            Else
                'divide by 3-32 case
                DevCommWrapper.SetBitfield(_dividebfs(0), Hex(0)) 'No bypass

                'high
                DevCommWrapper.SetBitfield(_dividebfs(1), Hex(Math.Floor((highLowDivide - (2 * Convert.ToDouble(_divideoffset))) / 2)))

                'low
                DevCommWrapper.SetBitfield(_dividebfs(2), Hex(Math.Ceiling((highLowDivide - (2 * Convert.ToDouble(_divideoffset))) / 2)))
            End If

            'prepre divider
            DevCommWrapper.SetBitfield(_dividebfs(3), Hex(auxDivide - Convert.ToDouble(_divideoffset)))
        Else
            ' No factor was found, so the registers are left unchanged and the entry goes back to
            ' the ratio they hold.
            entryInput(bitfield_to_divide())
        End If

        _ViewModelEventManager.BitFieldEventsEnabled = 1

        bitfield_changed_operations(_dividebfs(0))
    End Sub

    ''' <summary>
    ''' The limit is kept in _fmax(0) and in the base's _fmaxLimit, which the range check reads.
    ''' </summary>
    Public Overrides Property _fmaximum() As Double
        Get
            Return _fmax(0)
        End Get
        Set(ByVal val As Double)
            _fmax(0) = val
            MyBase._fmaximum = val
        End Set
    End Property

End Class
