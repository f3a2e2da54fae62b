' Checks WPF text boxes for entry errors and formats frequency values for display. The checks
' rewrite a box that fails with a default value, and IsPresent also shows a message box. The two
' display functions format with the current culture, drop digit grouping, trim trailing zeros and
' put back a single zero after a bare decimal separator.
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Controls

Module Validator
    Public Title As String = "Entry Error"

    'Check one textbox
    Public Function IsPresent(ByVal textBox As TextBox) As Boolean
        If textBox.Text = "" Then
            ' The box's Tag supplies the field name shown in the message.
            MessageBox.Show(textBox.Tag.ToString + " is a required field.", Title)
            textBox.Select(0, textBox.Text.Length)
            Return False
        Else
            Return True
        End If
    End Function
    'Check if Decimal
    Public Function IsDecimal(ByVal textBox As TextBox) As Boolean

        Dim number As Decimal
        Try
            ' Parsing follows the current culture, so the decimal separator must match the user's
            ' locale, and a failed parse resets the box to zero with two decimals.
            number = Convert.ToDecimal(textBox.Text)
            Return True
        Catch ex As System.FormatException
            textBox.Text = FormatNumber(0, 2)
            Return False
        Catch ex As NullReferenceException
            textBox.Text = FormatNumber(0, 2)
            Return False
        End Try
    End Function
    'Check if FEC is valid Integer
    Public Function IsValidFEC(ByVal textBox As TextBox) As Boolean

        Dim number As BigInteger
        Try
            ' The cast to BigInteger truncates the fraction, so "2.7" is rewritten as "2", while
            ' "0.5" becomes 0 and is reset to "1" with False returned.
            number = CType(Convert.ToDecimal(textBox.Text), BigInteger)
            If (number > 0) Then
                textBox.Text = number.ToString()
                Return True
            Else
                textBox.Text = "1"
                Return False
            End If
        Catch ex As System.FormatException
            textBox.Text = "1"
            Return False
        Catch ex As NullReferenceException
            textBox.Text = "1"
            Return False
        End Try
    End Function

    Public Function displaystring(ByVal _fin As Double, ByVal _dec As UInt16)
        Dim dispstr As String = ""
        Dim NumberDecimalSeparator As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim TrimChar As Char() = New Char() {"0"}

        ' The fifth argument turns off digit grouping, so the string holds only digits and the
        ' separator.
        Dim fstring = FormatNumber(_fin, _dec, , , TriState.False)
        ' Trimming only when decimals are requested keeps whole numbers such as "100" from losing
        ' their zeros; with 3 decimals, 12.0 becomes "12.000", then "12.", then "12.0".
        If _dec > 0 Then
            fstring = fstring.TrimEnd(TrimChar)
        End If
        Dim laststring = Microsoft.VisualBasic.Right(fstring, 1)
        If (laststring = NumberDecimalSeparator) Then
            dispstr = fstring & "0"
        Else
            dispstr = fstring
        End If
        Return dispstr
    End Function

    ''' <summary>
    ''' The input is in MHz and is scaled to the largest fitting unit, so 2500 becomes "2.5 GHz" and
    ''' 0.0325 becomes "32.5 kHz".
    ''' </summary>
    Public Function displaystringunits(ByVal _fin As Double, Optional ByVal _dec As UInt16 = 0)
        Dim dispstr As String = ""
        Dim _mult As Double = 1.0
        Dim _units As String = ""
        Dim NumberDecimalSeparator As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim TrimChar As Char() = New Char() {"0"}

        ' determine units 
        If _fin >= 1000 Then
            _mult = 0.001
            If _dec = 0 Then
                _dec = 10
            End If
            _units = "GHz"

        ElseIf _fin >= 1 Then
            _mult = 1.0
            If _dec = 0 Then
                _dec = 7
            End If
            _units = "MHz"

        ElseIf _fin >= 0.001 Then
            _mult = 1000
            If _dec = 0 Then
                _dec = 6
            End If
            _units = "kHz"
        Else
            _mult = MHz_to_Hz
            If _dec = 0 Then
                _dec = 6
            End If
            _units = "Hz"
        End If

        ' Trimming always runs here because a zero decimal count has been replaced by a positive
        ' default in each branch.
        Dim fstring = FormatNumber(_fin * _mult, _dec, , , TriState.False).TrimEnd(TrimChar)

        Dim laststring = Microsoft.VisualBasic.Right(fstring, 1)
        If (laststring = NumberDecimalSeparator) Then
            dispstr = fstring & "0" & " " & _units
        Else
            dispstr = fstring & " " & _units
        End If
        Return dispstr
    End Function

End Module
