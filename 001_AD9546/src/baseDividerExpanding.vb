Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes

''' <summary>
''' Expandable divider: a click on the entry opens a panel over its neighbours, and the panel closes
''' from its own label or from a click elsewhere.
''' </summary>
Public Class baseDividerExpanding
    Inherits baseDivider

    Protected _expanded As Boolean = False ' default to contracted
    Protected WithEvents _expand As New Rectangle
    Protected WithEvents lv As New Label 'lv as in link verylow
    Protected lbl_title As New Label
    Public _fraclength As Int32 = 4 'how many digits on the fractions of the output

    'view rendering parameters
    Private _zindex As Int32 = 0

    ''' <summary>
    ''' The container of the contents of the expanded content area. 
    ''' </summary>
    ''' <remarks></remarks>
    Protected WithEvents ExpandedContent As New Grid

    ''' <summary>
    ''' Container on which we attach the divider numerical input and such
    ''' </summary>
    ''' <remarks></remarks>
    Protected container As New Grid


    <CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1805:DoNotInitializeUnnecessarily")> _
    Private Sub divVal_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles divEntry.MouseLeftButtonDown
        ' Setting _compressed to False expands the block. Focus works only because RenderView sets
        ' Focusable to True.
        _compressed = False
        Focus()
    End Sub

    <CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1805:DoNotInitializeUnnecessarily")> _
    Private Sub lv_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lv.MouseLeftButtonDown
        ' This label sits inside the expanded panel, so it can only be clicked while expanded.
        _compressed = True
    End Sub

    Protected Overrides Sub RenderView(ByVal cv As Canvas)
        MyBase.RenderView(cv)

        'Disable text entry, we will need to re-enable this after we've implemented the expanded view
        divEntry.IsReadOnly = True
        ' The entry cannot take focus or text, so a click on it reaches the mouse handler that
        ' expands the block.
        divEntry.Focusable = False

        'Collapse Button config
        lv.Content = "Click to Collapse"
        lv.ToolTip = "Click to Collapse Block"
        lv.Cursor = Cursors.Hand
        lv.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
        lv.VerticalAlignment = System.Windows.VerticalAlignment.Bottom
        lv.FontSize = 7
        lv.Padding = New Thickness(3, 0, 0, 2)

        lbl_title.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        lbl_title.VerticalAlignment = System.Windows.VerticalAlignment.Top
        lbl_title.FontSize = 8
        lbl_title.Foreground = Media.Brushes.Blue
        lbl_title.Padding = New Thickness(3, 1, 0, 0)

        'fullsize rectangle placed for background and borders
        _expand.UseLayoutRounding = True
        _expand.RadiusX = 1D
        _expand.RadiusY = 1D
        ExpandedContent.Children.Add(_expand)

        'Build container for the children
        Dim lblsp As New StackPanel
        lblsp.Children.Add(lbl_title)
        lblsp.Children.Add(container)
        lblsp.Children.Add(lv)

        'whole-block container setup
        ExpandedContent.Children.Add(lblsp)
        ' Added after the base rendering, so the panel is drawn above the base content in
        ' MainGrid.
        MainGrid.Children.Add(ExpandedContent)

        Update_size()
        Update_tooltip()

        _zindex = Panel.GetZIndex(ExpandedContent)

        Focusable = True 'please make me focusable
    End Sub

    Protected Overrides Sub Update_tooltip()
        tooltip = "Click to Expand." + Chr(13) + "Div range: " + _divminimum.ToString + "-" + _divmaximum.ToString + Chr(13) + "Freq range: " + Validator.displaystringunits(_fmin, 0) + " - " + Validator.displaystringunits(_fmaxLimit, 0)
    End Sub

    ''' <summary>
    ''' if I'm newly told that my divider value has been changed, do something with that change
    ''' </summary>
    ''' <param name="val"></param>
    ''' <remarks></remarks>
    Public Overrides Sub entryInput(ByVal val As Double)
        ' Nets are recalculated only on a real change. The text below is refreshed on every call.
        If val <> _divVal Then
            _divVal = val 'entry point for frequency output change
            Update_nets_freq()
        End If

        'display correctly
        Dim str As String = FormatNumber(_divVal, _fraclength) 'display with enough digits after decimal to display adequately
        ' With _fraclength 4, "2.5000" trims to "2.5" and gets one zero back as "2.50", and
        ' "3.0000" becomes "3.0". "2.1250" ends in only one zero and is left as it is.
        If str(str.Length - 1) = "0" And str(str.Length - 2) = "0" Then 'both of the last two digits are zero, remove the final zero.
            str = str.TrimEnd(New Char() {"0"c}) 'trim all trailing zeroes off
            str = str + "0" 'place one zero back on, removing the extra zero from before
        End If

        MyBase.divEntry.Text = _symbol + str
    End Sub

    Public Overrides Sub Update_fill()
        MyBase.Update_fill()
        _expand.Fill = bgfill
        _expand.Stroke = fgstroke
    End Sub

    'Scalar to size the interior container down; roughly 1 being the average divider's size
    ''' <summary>
    ''' Size scaling, with 1 being the average divider's size
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Property HeightScalar As Double
        Get
            Return _hscale
        End Get

        Set(value As Double)
            _hscale = value
            Update_size()
        End Set
    End Property
    Private _hscale As Double = 2

    Public Property WidthScalar As Double
        Get
            Return _wscale
        End Get
        Set(value As Double)
            _wscale = value
            Update_size()
        End Set
    End Property
    Private _wscale As Double = 2

    Protected Overrides Sub Update_size()
        MyBase.Update_size()
        ' With the default HeightScalar of 2, the container is twice _ctrlh tall.
        container.Height = HeightScalar * _ctrlh
    End Sub

    Protected Overridable Sub Update_Visibility()
        Dim vis As Visibility
        If _expanded Then
            vis = Visibility.Visible

            ' Both branches set the same size, so only the panel's visibility differs. Hidden,
            ' unlike Collapsed, still reserves its layout space.
            Width = MainGrid.ActualWidth
            Height = MainGrid.ActualHeight

        Else
            vis = Visibility.Hidden

            Width = MainGrid.ActualWidth
            Height = MainGrid.ActualHeight

        End If

        ExpandedContent.Visibility = vis
    End Sub

    ''' <summary>
    ''' Inverse of _expanded. Every set runs the full state change, even when the value is
    ''' unchanged.
    ''' </summary>
    Public Property _compressed() As Boolean
        Get
            Return Not _expanded
        End Get
        Set(value As Boolean)
            _expanded = Not value
            ' Stays Nothing until Loaded, so a state set before then only changes visibility and
            ' z-order.
            If _clickAwayProvider IsNot Nothing Then
                _clickAwayProvider.Enabled = _expanded
            End If
            If _expanded Then
                ' The raised value is applied to the parent level, so the open panel draws over
                ' the levels around it.
                ZIndex = 9999999
            Else
                ZIndex = 0
            End If
            Update_Visibility()
        End Set
    End Property

    Public Property ZIndex As Int32
        Get
            Return _zindex
        End Get
        Set(value As Int32)
            _zindex = value
            ' With no level_out_ad9546 ancestor, the value is only stored and notified.
            If ParentLevel IsNot Nothing Then
                Panel.SetZIndex(ParentLevel, _zindex)
            End If
            NotifyPropertyChanged("ZIndex")
        End Set
    End Property

    Public ReadOnly Property ParentLevel() As FrameworkElement
        Get
            ' The ancestor search is cached once found, and repeated only while nothing has been
            ' found.
            If _parentLevel Is Nothing Then
                _parentLevel = VisualTreeHelpers.FindAncestor(Of level_out_ad9546)(Me)
            End If
            Return _parentLevel
        End Get
    End Property
    Private _parentLevel As FrameworkElement

    'Respond properly to a click-away event
    Private WithEvents _clickAwayProvider As ClickAwayProvider
    Private Sub baseBlock_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Created on Loaded so that MainGrid is already in the tree. It starts enabled only if the
        ' block is already expanded.
        _clickAwayProvider = New ClickAwayProvider(MainGrid)
        _clickAwayProvider.Enabled = Not _compressed
    End Sub
    Private Sub _clickAwayProvider_ClickAway(sender As Object, e As System.EventArgs) Handles _clickAwayProvider.ClickAway
        ' The guard stops the setter from running again when a click-away arrives while collapsed.
        If Not _compressed Then _compressed = True
    End Sub

End Class
