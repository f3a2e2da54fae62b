' Models a PLL block whose output frequency is the currently indexed input frequency multiplied by
' a stored divide value. DivideChanged is the one path that changes that value: it stores it,
' re-runs the error check, then pushes the new frequencies onward. A change to a divide bitfield
' only re-propagates frequencies. bitfield_to_divide reads the raw register value and applies an
' optional +1 offset, but it does not store the result itself.
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup


''' <summary>
''' Interaction logic for block_lf_pll2.xaml
''' </summary>
Partial Public Class block_lf_pll2
    Inherits baseLf

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RenderView(MainCanvas)
    End Sub

    'placeholders for hold calculated and bitfields values
    Protected _divminimum As Double = 1
    Protected _divmaximum As Double = 256
    Protected _divoffset As Boolean = False
    Public _dividebfs() As String = ({})
    Protected _divVal As Double = 0

    ''' <summary>
    ''' The input at _index is multiplied, not divided, by _divVal. For example, 10 MHz with _divVal
    ''' 8 gives 80 MHz. Because _divVal starts at 0, the output reads 0 until DivideChanged runs.
    ''' </summary>
    Protected Overrides Function Fout() As Double
        Return _frequency(_index) * _divVal
    End Function

    ''' <summary>
    ''' Order matters: the value is stored first so the error check and the net update both see the
    ''' new divide.
    ''' </summary>
    Public Sub DivideChanged(ByVal Divide As Double)
        _divVal = Divide
        error_check()
        Update_nets_freq()
    End Sub

#Region " bitfields "

    Protected Overrides Sub associateBitfields()
        linkBitfields({_powerbf, _dividebfs})
    End Sub
    'method to define what happens when a bitfield event happens
    Protected Overrides Sub bitfield_changed_operations(name As String)
        MyBase.bitfield_changed_operations(name)

        ' Only names in the divide bitfield group trigger a frequency push here; all other names
        ' are left to the base class.
        If _dividebfs.Contains(name) Then
            Update_nets_freq()
        End If
    End Sub
    'force update of mux output and bitfields 
    Public Overrides Sub initializeBFStates(Optional update As Boolean = False)
        ' Frequencies are pushed onward before the base class initializes its bitfield states.
        Update_nets_freq()
        MyBase.initializeBFStates(update)
    End Sub
    Public Overridable Function bitfield_to_divide()

        Dim res As Double
        ' Only the first name in _dividebfs is read.
        res = DevCommWrapper.GetBitfieldValueBuffer(_dividebfs(0))


        ' With the offset enabled, a raw value of 0 means divide 1 and 255 means divide 256.
        If _divoffset Then
            bitfield_to_divide = res + 1
        Else
            bitfield_to_divide = res
        End If
    End Function


#End Region
    ''' <summary>
    ''' Plain public wrappers over the protected fields; setting them triggers no validation, error
    ''' check or redraw.
    ''' </summary>
    Public Property _divmin As Double
        Get
            Return _divminimum
        End Get
        Set(value As Double)
            _divminimum = value
        End Set
    End Property
    Public Property _divmax As Double
        Get
            Return _divmaximum
        End Get
        Set(value As Double)
            _divmaximum = value
        End Set
    End Property
    Public Property _divideoffset As Boolean
        Get
            Return _divoffset
        End Get
        Set(value As Boolean)
            _divoffset = value
        End Set
    End Property
End Class
