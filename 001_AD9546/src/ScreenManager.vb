' Helpers that find and move WPF windows across monitors using the Windows Forms Screen API.
' GetScreen gives a window a native handle so the monitor holding most of it can be looked up, and
' MoveToScreen uses it to carry the window's offset from its current monitor over to another one.
' GetIsOnPrimaryScreen picks either restore bounds or live bounds and tests them for any overlap
' with the primary screen.
Imports System.Windows
'This tool is used to manage window placement
Public Class ScreenManager
    Public Shared Function GetScreen( _
            ByVal win As Window) As System.Windows.Forms.Screen
        ' Find the screen where the window is mostly located.
        Return System.Windows.Forms.Screen.FromHandle( _
            New System.Windows.Interop.WindowInteropHelper(win). _
            EnsureHandle())
    End Function

    Public Shared Function GetMainWindowScreen() As System.Windows.Forms.Screen
        Return GetScreen(Application.Current.MainWindow)
    End Function

    Public Shared Function GetIsOnPrimaryScreen( _
            ByVal win As Window) As Boolean
        Dim rect As Rect = win.RestoreBounds
        ' Live bounds are used only for a Normal window whose width and height both differ from
        ' RestoreBounds; for example, a Normal 800x600 window whose RestoreBounds reads 640x480 is
        ' tested at its Left, Top, Width and Height.
        Dim useLiveBounds As Boolean = _
            win.WindowState = WindowState.Normal And _
            win.Width <> win.RestoreBounds.Width And _
            win.Height <> win.RestoreBounds.Height
        If useLiveBounds Then
            rect = New Rect(win.Left, win.Top, win.Width, win.Height)
        End If
        Dim rect2 As New System.Drawing.Rectangle( _
            CInt(rect.X), CInt(rect.Y), _
            CInt(rect.Width), CInt(rect.Height))
        ' Any overlap counts, even a single pixel, after CInt rounds the coordinates.
        Return rect2.IntersectsWith( _
            System.Windows.Forms.Screen.PrimaryScreen.Bounds)
    End Function

    Public Shared Sub MoveToScreen( _
            ByVal win As Window, ByVal scr As System.Windows.Forms.Screen)
        Dim currentScreen As System.Windows.Forms.Screen = _
            ScreenManager.GetScreen(win)
        ' The offset is taken from the current monitor's top-left corner. A window at 2020,100 on
        ' a monitor starting at 1920,0 gives 100,100, so it lands at scr.Bounds.Left+100,
        ' scr.Bounds.Top+100.
        Dim currentScreenPos As Point = New Point( _
            win.RestoreBounds.Left - currentScreen.Bounds.Left, _
            win.RestoreBounds.Top - currentScreen.Bounds.Top)

        If win.WindowState = WindowState.Normal Then
            win.Left = scr.Bounds.Left + currentScreenPos.X
            win.Top = scr.Bounds.Top + currentScreenPos.Y
        Else
            ' The state is saved and the window is set to Normal so the new Left and Top become
            ' its position, then the saved state is applied again.
            Dim state As WindowState = win.WindowState
            win.WindowState = WindowState.Normal
            win.Left = scr.Bounds.Left + currentScreenPos.X
            win.Top = scr.Bounds.Top + currentScreenPos.Y
            win.WindowState = state
        End If
    End Sub
End Class
