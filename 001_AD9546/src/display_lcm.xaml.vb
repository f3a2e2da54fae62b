Imports System.Windows.Controls.Primitives


Public Class display_lcm
    Public _max As Double = 1250.0 'Maximum frequency allowed


    Protected _wiz As New Wizard
    Protected fgstroke As New System.Windows.Media.SolidColorBrush
    Public _scalars() As block_scalar = Nothing 'PLL1 dividers
    Public _fecs() As block_fec = Nothing  'Fast Edge combiners
    Public _freq As Double = 0.0 'Original input frequency
    Public _shared As Double = 1.0 'Common freqeuncy shared between all PLL1's
    Public fout As Double = 1.0 'An individual PLL1 Frequency after common frequency is removed

    Public Sub New()
      ' This call is required by the designer.
      InitializeComponent()
    End Sub

    Public Sub common_factors()
      'This function finds the product of the prime factors shared by all PLL dividers

      Dim lcf As System.Numerics.BigInteger = 1 'product of the common factors
      ' _scalars must hold at least one divider; with exactly one, _shared becomes the product of
      ' all its factors.
      Dim pf() As System.Numerics.BigInteger = _wiz.Primes(CType(_scalars(0)._d, Numerics.BigInteger)) 'prime factors are where lcf comes from
      Dim temp() As System.Numerics.BigInteger
      For i As Integer = 1 To _scalars.Length - 1
        temp = _wiz.Primes(CType(_scalars(i)._d, Numerics.BigInteger))

        ' For Each walks pf as it was when the loop started, so reassigning pf inside the loop
        ' does not skip items.
        For Each item In pf
          If Not temp.Contains(item) Then
            pf = _wiz.RemoveElementFromArray(pf, item, GetType(System.Numerics.BigInteger))
          Else
            temp = _wiz.RemoveElementFromArray(temp, item, GetType(System.Numerics.BigInteger))
          End If
        Next
      Next

      For Each x In pf
        lcf = System.Numerics.BigInteger.Multiply(lcf, x)
      Next
      Me._shared = lcf
    End Sub

    Public Sub update()
      common_factors()
      ' _shared must be recomputed first. Only the first combiner's output is used. Example: _fout
      ' 2500 and _shared 2 give 1250, which equals _max and so still shows black.
      fout = _fecs(0)._fout / _shared

      Me.lcm.Content = fout.ToString
      'Change to red if above _max
      If fout <= _max Then
        Me.display.Visibility = Windows.Visibility.Hidden
        lcm.Foreground = Windows.Media.Brushes.Black
      Else
        Me.display.Visibility = Windows.Visibility.Visible
        lcm.Foreground = Windows.Media.Brushes.Red
      End If
    End Sub

  End Class
