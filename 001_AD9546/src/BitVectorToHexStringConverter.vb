' Two-way binding converter between a bit vector and its hex text. Convert shows the vector in
' base 16 and remembers it, and ConvertBack parses the edited hex into a new vector of the
' remembered length, so a Convert call must come before any ConvertBack.
Imports DortaTor.Common
Imports System.Globalization
Imports System.Windows.Data


<ValueConversion(GetType(BitVector), GetType(String))> _
Public Class BitVectorToHexStringConverter
    Implements IValueConverter

    ''' <summary>
    ''' Holds the last vector passed to Convert. ConvertBack reuses its Length, so the width comes
    ''' from whichever binding this instance converted most recently.
    ''' </summary>
    Private _bitvector As BitVector
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Me._bitvector = TryCast(value, BitVector)
        If Me._bitvector Is Nothing Then Return Binding.DoNothing
        Return Me._bitvector.ToString(16)
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Text "1F" with a remembered length of 8 becomes New BitVector(8, 31). The text is parsed
        ' as a 32-bit Integer, so the hex must fit that range.
        Return New BitVector(_bitvector.Length, Integer.Parse(CStr(value), NumberStyles.HexNumber))
    End Function

End Class
