Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Clock.Components.ViewModels

''' <summary>
''' Shared by the 001/009 tests. DevCommWrapper's shared constructor, which the containers and managers
''' reach for their ClockViewModel, starts a WPF DispatcherTimer that cannot run here; so the tests build
''' a ClockViewModel over a small Coda map and set the program's objects up field by field, as their
''' constructors would.
''' </summary>
Friend Module TestSupport

    Friend Class MapClockViewModel
        Inherits ClockViewModel
        Public Sub New(map As XElement, ioUpdateField As String)
            MyBase.New("AD9546", New MemoryStream(Text.Encoding.UTF8.GetBytes(map.ToString())), Nothing, New Integer() {}, ioUpdateField)
        End Sub
    End Class

    ''' <summary>An object of type T whose constructor has not run.</summary>
    Friend Function Blank(Of T)() As T
        Return CType(RuntimeHelpers.GetUninitializedObject(GetType(T)), T)
    End Function

    Friend Sub SetField(obj As Object, type As Type, name As String, value As Object)
        type.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(obj, value)
    End Sub

End Module
