Namespace Components
    ''' <summary>
    ''' The AD9546 device model: the clock product "AD9546" with the memory map embedded in this program
    ''' (MemoryMap/AD9546.xml) and the views of its functional groups made by FunctionalGroupViewFactory.
    ''' </summary>
    Public Class AD9546ClockViewModel
        Inherits Clock.Components.ViewModels.ClockViewModel

        Public Const ProductID As String = "AD9546"
        Public Const MemoryMapResourceName As String = "AD9546.MemoryMap.xml"

        Public Sub New(ByVal statusRegisterAddresses As IEnumerable(Of Integer), ByVal ioUpdateBitFieldName As String)
            MyBase.New(ProductID, GetMemoryMapStream(), New FunctionalGroupViewFactory(), statusRegisterAddresses, ioUpdateBitFieldName)
        End Sub

        ''' <summary>
        ''' The Coda memory map of the AD9546; the ClockViewModel closes the stream after reading it.
        ''' </summary>
        Public Shared Function GetMemoryMapStream() As System.IO.Stream
            Return GetType(AD9546ClockViewModel).Assembly.GetManifestResourceStream(MemoryMapResourceName)
        End Function
    End Class
End Namespace
