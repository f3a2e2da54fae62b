Imports System.Collections
Imports DortaTor.Memory
Public Class CompareRegAddrs
    Implements IComparer
    ''' <summary>
    ''' Sorts registers in ascending order of their hex address. A non-Register argument or non-hex
    ''' address text throws, and equal addresses compare as 0.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        ' Compare the two addresses as integer values (even though they are strings)
        Dim A As StpRegister = DirectCast(x, StpRegister)
        Dim B As StpRegister = DirectCast(y, StpRegister)

        Dim AAddr = System.Convert.ToInt32(A.RegisterNumberHex, 16)
        Dim BAddr = System.Convert.ToInt32(B.RegisterNumberHex, 16)
        Dim result As Integer

        ' Convert the addresses to integer values
        ' and find which is greater as an integer
        If AAddr < BAddr Then
            result = -1
        ElseIf AAddr > BAddr Then
            result = 1
        Else
            result = 0
        End If

        Return result
    End Function
End Class

Public Class CompareIRegisterAddress
    Implements System.Collections.IComparer
    Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
                        Implements System.Collections.IComparer.Compare

        Dim A As DortaTor.Memory.Register = CType(x, DortaTor.Memory.Register)
        Dim B As DortaTor.Memory.Register = CType(y, DortaTor.Memory.Register)

        ' The address is converted to text and then read as base-16 digits.
        Dim AAddr = System.Convert.ToInt32(CStr(A.Address), 16)
        Dim BAddr = System.Convert.ToInt32(CStr(B.Address), 16)
        ' Convert the addresses to integer values
        ' and find which is greater as an integer
        If (AAddr < BAddr) Then
            Return -1
        ElseIf (AAddr > BAddr) Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class
