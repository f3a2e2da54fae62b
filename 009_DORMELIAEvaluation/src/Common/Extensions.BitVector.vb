' Extension methods that turn a BitVector into integer or floating-point values, using the
' conversions BitVector itself supports for CInt, CUInt, CLng and CULng. Each method checks for a
' Nothing vector and returns zero in that case, so callers can chain these conversions without a
' null check.
Imports DortaTor.Common

Namespace Common

    Public Module BitVectorExtensions

        <System.Runtime.CompilerServices.Extension()>
        Public Function ToInteger(ByVal Value As BitVector) As Integer

            Dim _value As Integer = 0

            ' A Nothing vector gives 0, which a caller cannot tell apart from a vector holding
            ' zero.
            If Not IsNothing(Value) Then _value = CInt(Value)

            Return _value

        End Function

        ''' <summary>
        ''' Gives the same result as ToInteger.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ToInt32(ByVal Value As BitVector) As Integer

            Dim _value As Integer = 0

            If Not IsNothing(Value) Then _value = CInt(Value)

            Return _value

        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function ToUInt32(ByVal Value As BitVector) As UInteger

            Dim _value As UInteger = 0

            If Not IsNothing(Value) Then _value = CUInt(Value)

            Return _value

        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function ToInt64(ByVal Value As BitVector) As Long

            Dim _value As Long = 0

            If Not IsNothing(Value) Then _value = CLng(Value)

            Return _value

        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function ToUInt64(ByVal Value As BitVector) As ULong

            Dim _value As ULong = 0

            If Not IsNothing(Value) Then _value = CULng(Value)

            Return _value

        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function ToDouble(ByVal Value As BitVector) As Double

            ' The value goes through Long, so the Double is always a whole number; a vector
            ' holding 5 returns 5.0.
            Dim _value As Long = 0

            If Not IsNothing(Value) Then _value = CLng(Value)

            Return CDbl(_value)

        End Function

    End Module

End Namespace
