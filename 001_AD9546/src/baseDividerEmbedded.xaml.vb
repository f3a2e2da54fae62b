''' <summary>
''' Extends the divider fill refresh so the entry text uses the foreground brush and the outline
''' shows only while the entry has keyboard focus.
''' </summary>
Public Class baseDividerEmbedded
    Inherits baseDivider

    Public Sub New()

    End Sub

    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        divEntry.Foreground = fgstroke
        If divEntry.IsKeyboardFocused Then
            block.Stroke = System.Windows.Media.Brushes.DeepSkyBlue
        Else
            block.Stroke = System.Windows.Media.Brushes.Transparent
        End If
    End Sub

End Class
