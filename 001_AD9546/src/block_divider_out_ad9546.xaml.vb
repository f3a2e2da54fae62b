' Distribution divider block that hosts two embedded entries, a half-step divide entry and a
' modulus-count entry, each shown in a two-column grid with a label beside it. Power state belongs
' to the divide entry alone through the IsPowered override. Update_fill pushes the block's error
' and power state into both entries before they repaint. bitfield_to_divide reads a whole part
' plus an optional 0.5 from the carry bitfield, and it turns a zero whole part into an unpowered
' divide of 1.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Partial Public Class block_divider_out_ad9546
    Inherits baseDividerExpanding

    Dim _hscale As Double = 2
    Public _qDiv As New block_divider_halfdiv_embedded
    Public _modCount As New block_divider_embedded

    ''' <summary>
    ''' The enumeration order of this dictionary sets the grid rows and pairs each label with its
    ''' entry in ConfigContentsLabels.
    ''' </summary>
    Private _divEmbedded As New Dictionary(Of String, baseDividerEmbedded) From {
        {"Divide", _qDiv},
        {"Mod Count", _modCount}
    }

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        MyBase.RenderView(MainCanvas)

        lbl_title.Content = "Distribution Divider"

        ' Each call adds columns, rows and children to the container, so the layout is built here
        ' once.
        ConfigContentsLabels()

        Dim entryHeight As Double = 22

        For Each _div In _divEmbedded.Values

            _div.HorizontalAlignment = HorizontalAlignment.Center
            _div.VerticalAlignment = VerticalAlignment.Center

            _div._transparent = True
            _div._height = entryHeight
            _div.Height = entryHeight
            _div._fminimum = Double.NegativeInfinity
            _div._fmaximum = Double.PositiveInfinity
            _div.Margin = New Thickness(-1, 0, 1, 0)

        Next

        _fraclength = 1

        Update_fill()

    End Sub

#Region "Update element contents"

    Public Sub ConfigContentsLabels()

        Dim _lblContents As New List(Of Label)
        Dim _tempGroupBoxes As New List(Of GroupBox)

        Dim _tempBinding As Binding
        For Each _div In _divEmbedded

            Dim _tempLabel As New Label

            _tempLabel.Content = _div.Key & ":"
            _tempLabel.FontSize = 7
            _tempLabel.VerticalAlignment = System.Windows.VerticalAlignment.Center
            _tempLabel.VerticalContentAlignment = System.Windows.VerticalAlignment.Center
            _tempLabel.HorizontalAlignment = Windows.HorizontalAlignment.Right
            _tempLabel.HorizontalContentAlignment = Windows.HorizontalAlignment.Right
            _tempLabel.Margin = New System.Windows.Thickness(1)
            ' Each label binds one-way to its entry's Visibility, so hiding an entry also hides
            ' its label.
            _tempBinding = New Binding("Visibility")
            _tempBinding.Mode = BindingMode.OneWay
            _tempBinding.Source = _div.Value
            _tempLabel.SetBinding(Windows.Controls.Label.VisibilityProperty, _tempBinding)
            _lblContents.Add(_tempLabel)

        Next

        For i = 0 To 1

            Dim _colDef As New ColumnDefinition
            ' Star widths 1 and 2 give the label column one third of the width and the entry
            ' column two thirds.
            _colDef.Width = New GridLength(1 + i, GridUnitType.Star)
            container.ColumnDefinitions.Add(_colDef)

        Next

        For i = 0 To _divEmbedded.Values.Count - 1

            ' Values(i) follows the same order as the loop that built the labels, so label i sits
            ' beside entry i.
            Dim _div As baseDividerEmbedded = _divEmbedded.Values(i)
            container.RowDefinitions.Add(New RowDefinition)
            Grid.SetRow(_div, i)
            Grid.SetRow(_lblContents(i), i)
            Grid.SetColumn(_lblContents(i), 0)
            Grid.SetColumn(_div, 1)
            container.Children.Add(_lblContents(i))
            container.Children.Add(_div)

        Next

    End Sub

    ''' <summary>
    ''' Wraps each entry in a titled group box, one per row. A WPF element has only one logical
    ''' parent, so the entries must not already be placed in the container by ConfigContentsLabels
    ''' when this runs.
    ''' </summary>
    Public Sub ConfigContentsGroupBoxes()

        Dim _divGroupBoxes As New List(Of GroupBox)
        For Each _div In _divEmbedded

            Dim _tempGrpBox As New GroupBox
            Dim _tempstack As New StackPanel
            Dim _tempDiv As baseDividerEmbedded = _div.Value

            _div.Value.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
            _div.Value.VerticalAlignment = System.Windows.VerticalAlignment.Center

            _div.Value._transparent = True
            _div.Value._height = Me.Height
            _div.Value.Height = Me.Height
            _div.Value._width = Me.Width
            _div.Value.Width = Me.Width

            _div.Value._fminimum = Double.NegativeInfinity
            _div.Value._fmaximum = Double.PositiveInfinity

            _tempGrpBox.Header = _div.Key
            _tempGrpBox.FontSize = 7

            _tempGrpBox.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
            _tempGrpBox.HorizontalContentAlignment = System.Windows.HorizontalAlignment.Center

            _tempstack.Children.Add(_tempDiv)
            _tempGrpBox.Content = _tempstack
            _divGroupBoxes.Add(_tempGrpBox)
        Next

        For i = 0 To _divEmbedded.Values.Count - 1
            Dim _div As baseDividerEmbedded = _divEmbedded.Values(i)
            Dim _grp As GroupBox = _divGroupBoxes(i)
            container.RowDefinitions.Add(New RowDefinition)
            Grid.SetRow(_grp, i)
            container.Children.Add(_grp)
        Next

    End Sub
    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        For Each _div In _divEmbedded.Values
            ' Entries take the full control width here, while the DPLL divider trims 5 from each.
            _div._width = _ctrlw
            _div.Width = _div._width
        Next
    End Sub

    Public Overrides Sub Update_fill()
        MyBase.Update_fill()

        For Each _div In _divEmbedded.Values
            ' Because IsPowered reads from the Divide entry, the Mod Count entry takes its power
            ' state from the Divide entry.
            _div._error = _error
            _div.IsPowered = IsPowered
            _div.Update_fill()

        Next

    End Sub

#End Region

#Region "Input Element Updates"
#End Region

#Region "Event Handlers"
#End Region

#Region "Page Independent Code"

    Public Overrides Function bitfield_to_divide() As Object

        Dim result As Object
        ' Whole part 3 with the carry set reads as 3.5; whole part 0 marks the block unpowered and
        ' returns 1.
        Dim _wholePart As Double = GetBitfieldValueBuffer(_dividebfs(0))
        Dim _bitCarry As Boolean = GetBitfieldValueBuffer(_dividebfs(1))

        If _wholePart = 0 Then
            IsPowered = False
            result = 1
        Else
            If _bitCarry = True Then
                _wholePart += 0.5
            End If
            result = _wholePart
        End If

        Return result
    End Function

#End Region

#Region "Dependency Properties"

    Public Overrides Property IsPowered() As Boolean
        Get
            ' The block keeps no power flag of its own, so reads and writes go straight to the
            ' Divide entry.
            Return _qDiv.IsPowered
        End Get
        Set(value As Boolean)
            _qDiv.IsPowered = value
        End Set
    End Property

#End Region

End Class
