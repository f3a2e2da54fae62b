' Holds a register array. SortRegisters orders it in place with CompareRegAddrs, and any
' exception, such as a Nothing array, is caught and ignored.
Imports DortaTor.Hardware
Imports DortaTor.Memory
Imports Clock.Components.ViewModels
Imports System.Windows
Imports System.Windows.Threading

Public Structure RegisterMap
    Public Registers As StpRegister()

    Public Sub SortRegisters()
        Try
            Dim Comparer As New CompareRegAddrs
            Array.Sort(Me.Registers, Comparer)
        Catch ex As Exception

        End Try
    End Sub
End Structure
