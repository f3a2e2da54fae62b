' Declares four Cdecl entry points exported by the native GuiPythonIface library so managed code
' can call them directly; strings are marshalled as Unicode and each function returns an Integer
' status.
Imports System.Runtime.InteropServices
Imports System.Text

Module CWrapperModule

    <DllImport("GuiPythonIface", EntryPoint:="pyInitInterpreter", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)>
    Public Function pyInitInterpreter() As Integer
    End Function

    <DllImport("GuiPythonIface", EntryPoint:="pyDeInitInterpreter", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)>
    Public Function pyDeInitInterpreter() As Integer
    End Function

    ''' <summary>
    ''' The StringBuilder arguments here and in pyGetValue are marshalled as writable buffers the
    ''' native side fills in, so their capacity must be set before the call to hold the expected
    ''' text.
    ''' </summary>
    <DllImport("GuiPythonIface", EntryPoint:="pyExecStr", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)>
    Public Function pyExecStr(ByVal inStr As String, ByVal errMsg As StringBuilder) As Integer
    End Function

    <DllImport("GuiPythonIface", EntryPoint:="pyGetValue", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True, CallingConvention:=CallingConvention.Cdecl)>
    Public Function pyGetValue(ByVal varName As String, ByVal varValue As StringBuilder) As Integer
    End Function

End Module
