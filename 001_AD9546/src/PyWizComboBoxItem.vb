' A combo box item that carries an Index, which is -1 until assigned, and a Catagory string that
' follows the item's enabled state: "A" while enabled and "B" once disabled.
Imports System.Windows.Controls

Public Class PyWizComboBoxItem
    Inherits ComboBoxItem

    Private _index As Integer = -1
    Private _Catagory As String

    Sub New()
        Catagory = "A"
    End Sub

    Property Index As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            _index = value
        End Set
    End Property


    Property Catagory() As String
        Get
            Return _Catagory
        End Get
        Set(ByVal value As String)
            _Catagory = value
        End Set
    End Property

    ''' <summary>
    ''' NewValue holds the new IsEnabled value. The constructor sets "A" to match the default
    ''' enabled state.
    ''' </summary>
    Private Sub PyWizComboBoxItem_IsEnabledChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
        If e.NewValue Then
            Catagory = "A"
        Else
            Catagory = "B"
        End If
    End Sub


End Class
