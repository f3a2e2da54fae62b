Namespace Memory.Register

    ''' <summary>
    ''' Raises Read and Write when the watched register is read or written.
    ''' </summary>
    Public Interface IRegisterIOWatcher
        Property Register As DortaTor.Memory.Register
        Event Read As EventHandler
        Event Write As EventHandler
    End Interface

End Namespace

Namespace Memory.BitField

    ''' <summary>
    ''' Raises Read and Write when a register holding the watched bit field is read or written.
    ''' </summary>
    Public Interface IBitFieldIOWatcher
        Property BitField As DortaTor.Memory.BitField
        Event Read As EventHandler
        Event Write As EventHandler
    End Interface

End Namespace
