Imports System.Windows
''' <summary>
''' Provides an event for when a user clicks outside of a control's area (after having clicked within first...)
''' </summary>
''' <remarks></remarks>
Public Class ClickAwayProvider

    Private WithEvents _control As FrameworkElement
    Private _parentWindow As Window
    Private _Enabled As Boolean
    Private _EnableOnClick As Boolean

    Public Delegate Sub ClickAwayEventHandler(sender As Object, e As EventArgs)

    Public Event ClickAway As ClickAwayEventHandler

    Public Sub New(Control As FrameworkElement)

        _control = Control

        ' GetWindow returns Nothing when the control is not yet in a window. Outside design mode
        ' that throws here, and the Loaded handler tries the lookup again.
        _parentWindow = Window.GetWindow(_control)

        If Not System.ComponentModel.DesignerProperties.GetIsInDesignMode(_control) Then
            If _control Is Nothing Then Throw New ArgumentNullException("Control cannot be null!")

            If _parentWindow Is Nothing Then Throw New Exception("Unable to get Parent Window.")
        End If
    End Sub

    Private Sub _control_Loaded(sender As Object, e As RoutedEventArgs) Handles _control.Loaded
        'special NULL check for parent window (for this and property but not member)
        If _parentWindow Is Nothing Then _parentWindow = Window.GetWindow(_control)
        If Not System.ComponentModel.DesignerProperties.GetIsInDesignMode(_control) Then
            If _parentWindow Is Nothing Then Throw New Exception("Unable to get Parent Window.")
        End If
    End Sub

    Private Sub _parentWindow_PreviewMouseUp(sender As Object, e As Input.MouseButtonEventArgs)
        ' Enabled is cleared before the event is raised. That unhooks the window handler, so one
        ' outside click raises ClickAway once, and the provider must be armed again after that.
        If Enabled And (MouseIsOverControl = False) And (e.LeftButton = Input.MouseButtonState.Released) Then
            'turn it off...
            Enabled = False

            'and raise our event (not much use in not doing something after a click outside of the control...)
            RaiseEvent ClickAway(_control, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Preview event, so a release inside the control arms the provider even when a child handles
    ''' the click.
    ''' </summary>
    Private Sub _control_MouseUp(sender As Object, e As Input.MouseButtonEventArgs)
        If (e.LeftButton = Input.MouseButtonState.Released) And EnableOnClick Then
            Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The mouse position is relative to the control, with inclusive bounds. For a 100 x 20
    ''' control, the point (100, 20) still counts as inside.
    ''' </summary>
    Public ReadOnly Property MouseIsOverControl
        Get
            Dim pos = Input.Mouse.GetPosition(_control)

            Return (pos.X >= 0) And (pos.X <= _control.ActualWidth) And (pos.Y >= 0) And (pos.Y <= _control.ActualHeight)
        End Get
    End Property

    'Gets or sets boolean property Enabled
    Public Property Enabled() As Boolean

        Get
            Return _Enabled
        End Get

        Set(value As Boolean)
            'only if changed
            If value <> _Enabled Then

                If value And (Not _Enabled) Then
                    ' Needs _parentWindow to be set, so enable only after the window has been
                    ' found.
                    AddHandler _parentWindow.PreviewMouseUp, AddressOf _parentWindow_PreviewMouseUp

                ElseIf (Not value) And _Enabled Then
                    RemoveHandler _parentWindow.PreviewMouseUp, AddressOf _parentWindow_PreviewMouseUp

                End If

                _Enabled = value

            End If

        End Set
    End Property
    'Gets or sets boolean property EnableOnClick
    Public Property EnableOnClick() As Boolean
        Get
            Return _EnableOnClick
        End Get
        Set(value As Boolean)
            'only if changed
            If value <> _EnableOnClick Then
                ' Same rule for the control's handler: it is attached at most once and removed
                ' only if attached.
                If value And (Not _EnableOnClick) Then
                    AddHandler _control.PreviewMouseUp, AddressOf _control_MouseUp
                ElseIf (Not value) And _EnableOnClick Then
                    RemoveHandler _control.PreviewMouseUp, AddressOf _control_MouseUp
                End If

                _EnableOnClick = value


            End If

        End Set
    End Property

End Class 'ClickAwayProvider
