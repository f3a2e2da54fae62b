' Declares an empty view-model class whose constructor does nothing.
Imports DortaTor.Common

Public Class ClockDeviceViewModel

#Region " Constructors "


    Public Sub New()

    End Sub

#End Region ' Constructors

End Class
