' Gives a diagram level a collapsed or expanded state and places it in its parent panel's z-order
' by that state and focus. Setting Collapsed or Expanded sets HasFocus to the new expanded state.
' HasFocus recomputes ZValue and writes it through ZIndex to Panel.SetZIndex on ParentLevel, which
' defaults to the control itself. A click is only reported through Clicked, and handlers decide
' whether to toggle.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports AD9546.Constants
Imports System.Windows

Public Class baseLevelExpanderUpdated
    Inherits baseLevel

    Private _collapsedZIndex As UInt16 = 0
    Private _expandedZIndex As UInt16 = 500

    Protected Children As New List(Of baseLevelExpanderUpdated)

    Private _collapsed As Boolean = True
    Public Overridable Property Collapsed As Boolean
        Set(ByVal value As Boolean)
            If value <> _collapsed Then
                _collapsed = value
                ' Runs after _collapsed changes, so ZValue sees the new state: expanding gives 500
                ' + 1 = 501 and collapsing gives 0.
                HasFocus = Expanded
                NotifyPropertyChanged("Collapsed")
                NotifyPropertyChanged("Expanded")
            End If
        End Set
        Get
            Return _collapsed
        End Get
    End Property

    Public Property Expanded As Boolean
        Set(ByVal value As Boolean)
            ' A value equal to _collapsed means a real change; for example, Expanded = True while
            ' collapsed.
            If value = _collapsed Then
                _collapsed = Not value
                HasFocus = Expanded
                NotifyPropertyChanged("Collapsed")
                NotifyPropertyChanged("Expanded")
            End If

        End Set
        Get
            Return Not _collapsed
        End Get
    End Property

    Private _zindex As Integer = 0
    Public Property ZIndex As Integer
        Get
            Return _zindex
        End Get
        Set(value As Integer)
            _zindex = value
            ' Without a parent element, only the stored value and the notification change.
            If ParentLevel IsNot Nothing Then
                Panel.SetZIndex(ParentLevel, _zindex)
            End If
            NotifyPropertyChanged("ZIndex")
        End Set
    End Property

    Protected _parentLevel As FrameworkElement = Me

    Public Property ParentLevel As FrameworkElement
        Get
            Return _parentLevel
        End Get
        Set(ByVal value As FrameworkElement)
            _parentLevel = value
        End Set
    End Property

    Private _HasFocus As Boolean = False
    Public Property HasFocus As Boolean
        Get
            Return _HasFocus
        End Get
        Set(value As Boolean)
            _HasFocus = value
            ' Always reassigns ZIndex, which notifies even when the value is unchanged.
            ZIndex = ZValue
        End Set
    End Property

    Protected ReadOnly Property ZValue As UInt16
        Get
            Dim z As UInt16 = 0
            ' Reads the Overridable Collapsed property, so a subclass override changes the
            ' stacking.
            If Collapsed Then z = _collapsedZIndex Else z = _expandedZIndex
            If HasFocus Then z += 1
            Return z
        End Get
    End Property

    Public Event Clicked(ByRef sender As baseLevelExpanderUpdated)

    Protected Sub Toggle_collapsed(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Only reports the click; Collapsed is not changed here.
        RaiseEvent Clicked(Me)
    End Sub
End Class
