' Draws an auxiliary NCO block with a pop-out panel. The constructor stacks a title, a grid of
' labelled text boxes and a "Click to Collapse" label over a rounded rectangle, then adds that
' panel to MainGrid. The panel's visibility is bound to the Expanded property, so writing Expanded
' is what shows or hides it. Clicking the bottom label or moving the pointer out of the panel
' collapses it. ConfigContentsLabels fills the grid from the inputs dictionary, and the overridden
' size, fill and tooltip updates keep the panel in step with the block's scale, colours and
' frequency range.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class block_auxnco
    ''' <summary>
    ''' Rounded background of the expanded panel; Update_fill gives it the same fill and stroke as
    ''' the block itself.
    ''' </summary>
    Protected WithEvents _expand As New Rectangle
    Protected WithEvents lv As New Label 'for the closing label
    Protected lbl_title As New Label
    Protected WithEvents ExpandedContent As New Grid
    Protected container As New Grid
    ''' <summary>
    ''' Maps each caption to its text box; ConfigContentsLabels turns each entry into one grid row,
    ''' using the key as the label text.
    ''' </summary>
    Private inputs As New Dictionary(Of String, TextBox)
    Protected _expanded As Boolean = False
    ''' <summary>
    ''' Both scale factors start at 2.0; in this class only the height factor is applied, to
    ''' container.Height.
    ''' </summary>
    Private _hscale As Double = 2.0
    Private _wscale As Double = 2.0

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        RenderView(MainCanvas)
        'create the label
        lv.Content = "Click to Collapse"
        lv.ToolTip = "Click to Collapse Block"
        lv.Cursor = Cursors.Hand
        lv.HorizontalAlignment = Windows.HorizontalAlignment.Center
        lv.VerticalAlignment = Windows.VerticalAlignment.Bottom
        lv.FontSize = 7
        lv.Padding = New Thickness(3, 0, 0, 2)
        'create the title
        lbl_title.HorizontalAlignment = Windows.HorizontalAlignment.Left
        lbl_title.VerticalAlignment = Windows.VerticalAlignment.Top
        lbl_title.FontSize = 8
        lbl_title.Foreground = Brushes.Blue
        lbl_title.Padding = New Thickness(3, 1, 0, 0)

        'Putting together the expanded content grid
        _expand.UseLayoutRounding = True
        _expand.RadiusX = 1
        _expand.RadiusY = 1

        ExpandedContent.Children.Add(_expand)

        Dim subExpandStack As New StackPanel
        subExpandStack.Children.Add(lbl_title)
        subExpandStack.Children.Add(container)
        subExpandStack.Children.Add(lv)
        ExpandedContent.Children.Add(subExpandStack)

        ' The binding source is this control, and Expanded raises NotifyPropertyChanged, so
        ' setting Expanded is enough to show or hide the panel. Button.VisibilityProperty is the
        ' shared UIElement property, so it also applies to a Grid.
        Dim expandbind As New Binding("Expanded")
        expandbind.Converter = New EnableToCollapsedVisibilityConverter
        expandbind.Source = Me
        ExpandedContent.SetBinding(Button.VisibilityProperty, expandbind)

        MainGrid.Children.Add(ExpandedContent)

        ' Run last so the container height and the frequency-range tooltip reflect the default
        ' scalars and limits.
        Update_size()
        Update_tooltip()
    End Sub

    Public Sub ConfigureBitfieldRefs(auxncoRef As aux_ncoContainer)
        Dim freqbind As New Binding("FrequencyInput")
        freqbind.Source = Me
        ' Binds the block text box's text to FrequencyInput on this instance, so edits and updates
        ' pass through that property.
        block.SetBinding(TextBox.TextProperty, freqbind)
    End Sub

    Public Sub ConfigContentsLabels()
        'just blueprinting for now
        Dim labels As New List(Of Label)
        Dim grpbxs As New List(Of GroupBox)
        For Each mtbx In inputs
            Dim nlabel As New Label
            nlabel.Content = mtbx.Key & ":"
            nlabel.FontSize = 7
            nlabel.VerticalAlignment = Windows.VerticalAlignment.Center
            nlabel.VerticalContentAlignment = Windows.VerticalAlignment.Center
            nlabel.HorizontalAlignment = Windows.HorizontalAlignment.Right
            nlabel.HorizontalContentAlignment = Windows.HorizontalAlignment.Right
            nlabel.Margin = New Thickness(1)
            labels.Add(nlabel)
        Next
        ' Column 0 gets width 1* and column 1 gets 2*, so labels take one third of the width and
        ' text boxes two thirds. Each call appends two more columns and re-adds the same text
        ' boxes, so this is meant to run once.
        For index = 0 To 1
            Dim ncol As New ColumnDefinition
            ncol.Width = New GridLength(1 + index, GridUnitType.Star)
            container.ColumnDefinitions.Add(ncol)
        Next
        ' Both loops walk inputs in the same order, so labels(index) is the label for the text
        ' box placed in the same row.
        For index = 0 To inputs.Values.Count - 1
            Dim mtbx As TextBox = inputs.Values(index)
            container.RowDefinitions.Add(New RowDefinition)
            Grid.SetRow(mtbx, index)
            Grid.SetRow(labels(index), index)
            Grid.SetColumn(labels(index), 0)
            Grid.SetColumn(mtbx, 1)
            container.Children.Add(labels(index))
            container.Children.Add(mtbx)
        Next
    End Sub

    Protected Overrides Sub Update_tooltip()
        ' vbCr splits the hint and the range onto two lines; the range is built from _fmin and
        ' _fmaxLimit with no decimal places.
        ToolTip = "Click to Expand." + vbCr + "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
    End Sub

    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        ' Example: with the default HeightScalar of 2.0 and a _ctrlh of 20, the content grid is 40
        ' units tall.
        container.Height = HeightScalar * _ctrlh
    End Sub

    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        _expand.Fill = bgfill
        _expand.Stroke = fgstroke
    End Sub

    Public Overrides Sub Frequency(_fin As Double, index As UShort)
        ' Passes straight to the base handling; the expanded panel adds nothing to frequency
        ' propagation.
        MyBase.Frequency(_fin, index)
    End Sub

    ''' <summary>
    ''' The kind of NCO this block stands for, e.g. "Aux".
    ''' </summary>
    Public Property NCOType As String
    ''' <summary>
    ''' In this class only the collapse label and the pointer leaving the panel write this, and both
    ''' set it to False.
    ''' </summary>
    Public Property Expanded As Boolean
        Get
            Return _expanded
        End Get
        Set(value As Boolean)
            _expanded = value
            NotifyPropertyChanged("Expanded")
        End Set
    End Property

    Public Property HeightScalar As Double
        Get
            Return _hscale
        End Get
        Set(value As Double)
            _hscale = value
            ' Changing either scalar resizes the block at once; the override here reads only
            ' HeightScalar.
            Update_size()
        End Set
    End Property

    Public Property WidthScalar As Double
        Get
            Return _wscale
        End Get
        Set(value As Double)
            _wscale = value
            Update_size()
        End Set
    End Property

    Private Sub divVal_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles block.MouseLeftButtonDown, _sineplot.MouseLeftButtonDown
        'To prevent a namespace conflict, access to the frequency divider GUI is done in outer container

    End Sub

    Private Sub lv_MouseLeftButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles lv.MouseLeftButtonDown
        Expanded = False
    End Sub

    ''' <summary>
    ''' Because leaving the panel collapses it, the panel stays open only while the pointer is over
    ''' it.
    ''' </summary>
    Private Sub auto_collapse(sender As Object, e As RoutedEventArgs) Handles ExpandedContent.MouseLeave
        Expanded = False
    End Sub
End Class
