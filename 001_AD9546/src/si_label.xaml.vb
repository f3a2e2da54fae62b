''' <summary>
''' Label that shows the value of its DataContext (the profile panel's reference clock name).
''' </summary>
Public Class si_label
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
