Imports System.Runtime.CompilerServices
Imports DortaTor.Common
Imports DortaTor.Memory

Namespace Common

    Public Module RegisterExtensions

        ''' <summary>
        ''' Builds the register's power-on value from the default data of the bit fields its slices
        ''' belong to, without changing the register. Bits of slices that belong to no field stay 0.
        ''' </summary>
        <Extension()>
        Public Function GetDefaultData(ByVal register As Register) As BitVector
            Dim result As New BitVector(register.Length)
            For Each slice As BitSlice In register.Slices
                If slice.SourceBinding IsNot Nothing Then
                    With slice.SourceBinding
                        result(slice.TargetBinding.Section.High, slice.TargetBinding.Section.Low) =
                            CType(.Aggregate, BitField).Implementation.DefaultData(.Section.High, .Section.Low)
                    End With
                End If
            Next
            Return result
        End Function

    End Module

End Namespace
