Imports System.Windows.Media

Partial Public Class itemInfo
    Inherits baseExpanderItem
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' The inline color goes to the label text and the outline color to the circle stroke, each
    ''' after the base call.
    ''' </summary>
    Public Overrides Sub setInlineColor(ByVal _c As SolidColorBrush)
        MyBase.setInlineColor(_c)
        Dim _parts() = {lbl}
        For Each _p In _parts
            _p.Foreground = _c
        Next

    End Sub

    Public Overrides Sub setOutlineColor(ByVal _c As SolidColorBrush)
        MyBase.setOutlineColor(_c)

        Dim _part() = {circle}

        For Each _p In _part
            _p.Stroke = _c
        Next

    End Sub
End Class
