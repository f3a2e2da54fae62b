' Wraps the names and values of an enum type in a collection view, so a list control can bind to
' it and the view's current item acts as the selection. The constructor builds one item per value
' returned for the type. The SelectItem overloads move the current item by value, by name or by
' both. Every current-item change raises property change notices for SelectedItem and
' SelectedValue.
Imports System.Windows.Data
Imports System.ComponentModel

Public Class EnumItemsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Immutable name/value pair. ToString returns Name, so a control that shows items without a
    ''' template displays the enum member's name.
    ''' </summary>
    Public Structure EnumItem
        Public ReadOnly Name As String
        Public ReadOnly Value As Integer
        Public Sub New(ByVal ItemName As String, ByVal ItemValue As Integer)
            Name = ItemName
            Value = ItemValue
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Structure
    ''' <summary>
    ''' WithEvents lets _items_CurrentChanged handle the view's CurrentChanged event, which is how
    ''' selection changes reach bound clients.
    ''' </summary>
    Private WithEvents _items As ICollectionView
    Public Sub New(ByVal e As Type)
        If e Is Nothing Then
            Throw New ArgumentNullException("e", "Argument must be an ENUM type!")
        End If
        If Not e.IsEnum Then
            Throw New ArgumentException("Argument must be an ENUM type!", "e")
        End If
        Dim enumItems As New List(Of EnumItem)
        ' The direct cast to Integer() needs an enum whose underlying type is Integer. Members
        ' that share a value give repeated entries, and GetName returns the same name for each of
        ' them.
        Dim values() As Integer = DirectCast([Enum].GetValues(e), Integer())
        For Each v As Integer In values
            Dim name As String = [Enum].GetName(e, v)
            enumItems.Add(New EnumItem(name, v))
        Next
        ' The default view tracks a current item, which serves as the selection.
        _items = CollectionViewSource.GetDefaultView(enumItems)

    End Sub
    Public ReadOnly Property Items As ICollectionView
        Get
            Return _items
        End Get
    End Property

    Public ReadOnly Property SelectedItem As EnumItem
        Get
            Dim item As Object = _items.CurrentItem
            ' MSDN states that item should be 'Nothing' if nothing is selected,
            ' but it seems to return the EnumItem with all default values instead,
            ' so this test may be unnecessary - but just to be safe...
            If item Is Nothing Then
                ' EnumItem is a structure, so Nothing here yields a default item with Name Nothing
                ' and Value 0 rather than a null reference.
                Return Nothing
            Else
                Return DirectCast(item, EnumItem)
            End If
        End Get
    End Property

    Public ReadOnly Property SelectedValue As Integer
        Get
            ' With no selection this reads 0 from the default item, which can equal a real
            ' member's value.
            Return SelectedItem.Value
        End Get
    End Property
    ''' <summary>
    ''' Moves the current item to the first entry with a matching value. If no entry matches, the
    ''' selection is left as it was.
    ''' </summary>
    Public Overridable Sub SelectItem(ByVal itemValue As Integer)
        For Each itm As EnumItem In Items.SourceCollection
            If itm.Value = itemValue Then
                Items.MoveCurrentTo(itm)
                Return
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same search by name; a name that matches no entry leaves the selection unchanged.
    ''' </summary>
    Public Overridable Sub SelectItem(ByVal itemName As String)
        For Each itm As EnumItem In Items.SourceCollection
            If itm.Name = itemName Then
                Items.MoveCurrentTo(itm)
                Return
            End If
        Next

    End Sub

    Public Overridable Sub SelectItem(ByVal item As EnumItem)
        For Each itm As EnumItem In Items.SourceCollection
            ' Both name and value must match, which tells apart enum members that share a value.
            If itm.Value = item.Value And itm.Name = item.Name Then
                Items.MoveCurrentTo(itm)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' SelectedValue is read from SelectedItem, so both notices are raised together on each
    ''' current-item change.
    ''' </summary>
    Private Sub _items_CurrentChanged(sender As Object, e As EventArgs) Handles _items.CurrentChanged
        onPropertyChanged("SelectedItem")
        onPropertyChanged("SelectedValue")
    End Sub
End Class
