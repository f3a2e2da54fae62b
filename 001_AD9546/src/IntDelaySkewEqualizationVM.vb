' Backs a deskew view with a fixed set of fourteen named paths: references, M outputs, zero-delay
' channels and loopback. Each path has its own selection flag, rise-time choices and status text.
' The constructor creates every path in one list and then exposes each one through its own
' read-only property, so the view can bind to them by name. The command's enablement is worked out
' from that list on every read, and becomes true once any path is selected. The nested
' DeskewPathVM keeps each path's rise-time list behind a collection view and copies the view's
' current item into SelectedRiseTime.
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Windows.Input
Imports DortaTor.Common

Public Class IntDelaySkewEqualizationVM : Inherits ViewModelBase
    ''' <summary>
    ''' This list owns the path objects, and the named properties below refer to the same instances.
    ''' A change made through RefA is therefore seen when iterating here.
    ''' </summary>
    Dim _deskew_paths As IList(Of DeskewPathVM) = New List(Of DeskewPathVM)
    Public Sub New()
        ' The order of this array sets the scan order used by CanExecute. The names must match the
        ' strings in the lookups below exactly.
        For Each p In {"RefA", "RefAA", "RefB", "RefBB", "M0", "M1", "M2", "M3", "M4", "M5", "M6", "Zero Delay Ch0", "Zero Delay Ch1", "Loopback"}
            _deskew_paths.Add(New DeskewPathVM(p))
        Next
        ' Each lookup returns Nothing if the name is missing from the array above, which leaves
        ' that property empty. If a name appears twice, the first match wins.
        RefA = _deskew_paths.FirstOrDefault(Function(p) p.Name = "RefA")
        RefAA = _deskew_paths.FirstOrDefault(Function(p) p.Name = "RefAA")
        RefB = _deskew_paths.FirstOrDefault(Function(p) p.Name = "RefB")
        RefBB = _deskew_paths.FirstOrDefault(Function(p) p.Name = "RefBB")

        M0 = _deskew_paths.FirstOrDefault(Function(p) p.Name = "M0")
        M1 = _deskew_paths.FirstOrDefault(Function(p) p.Name = "M1")
        M2 = _deskew_paths.FirstOrDefault(Function(p) p.Name = "M2")
        M3 = _deskew_paths.FirstOrDefault(Function(p) p.Name = "M3")
        M4 = _deskew_paths.FirstOrDefault(Function(p) p.Name = "M4")
        M5 = _deskew_paths.FirstOrDefault(Function(p) p.Name = "M5")
        M6 = _deskew_paths.FirstOrDefault(Function(p) p.Name = "M6")

        ZeroDelayCh0 = _deskew_paths.FirstOrDefault(Function(p) p.Name = "Zero Delay Ch0")
        ZeroDelayCh1 = _deskew_paths.FirstOrDefault(Function(p) p.Name = "Zero Delay Ch1")
        LoopBack = _deskew_paths.FirstOrDefault(Function(p) p.Name = "Loopback")

        ' CanExecute is passed as the predicate, so the command is enabled exactly when at least
        ' one path has IsSelected set.
        ExecuteCommand = New RelayCommand(AddressOf CalculateDeskew, Function() CanExecute)
    End Sub
    Private _canExecute As Boolean
    ''' <summary>
    ''' This is computed on every read by scanning the paths and stopping at the first selected one.
    ''' For example, with only M2 selected it returns True at the seventh path, and with none
    ''' selected it returns False. A value written through the setter is replaced by the next read.
    ''' </summary>
    Property CanExecute As Boolean
        Get
            _canExecute = False
            For Each p In _deskew_paths
                If p.IsSelected Then
                    _canExecute = True
                    Exit For
                End If
            Next
            Return _canExecute
        End Get
        Set(ByVal value As Boolean)
            If _canExecute <> value Then
                _canExecute = value
            End If
        End Set
    End Property

    Sub CalculateDeskew(o As Object)

    End Sub
    Private _ExecuteCommand As ICommand
    Public Property ExecuteCommand() As ICommand
        Get
            Return _ExecuteCommand
        End Get
        Set(ByVal value As ICommand)
            _ExecuteCommand = value
        End Set
    End Property


    Private _refA As DeskewPathVM
    ''' <summary>
    ''' This and the path properties below have private setters and raise no change notification.
    ''' They are assigned once in the constructor, before any binding reads them.
    ''' </summary>
    Property RefA As DeskewPathVM
        Get
            Return _refA
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _refA = value
        End Set
    End Property

    Private _refAA As DeskewPathVM
    Property RefAA As DeskewPathVM
        Get
            Return _refAA
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _refAA = value
        End Set
    End Property

    Private _refB As DeskewPathVM
    Property RefB As DeskewPathVM
        Get
            Return _refB
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _refB = value
        End Set
    End Property

    Private _refBB As DeskewPathVM
    Property RefBB As DeskewPathVM
        Get
            Return _refBB
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _refBB = value
        End Set
    End Property

    Private _M0 As DeskewPathVM
    Property M0 As DeskewPathVM
        Get
            Return _M0
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _M0 = value
        End Set
    End Property

    Private _M1 As DeskewPathVM
    Property M1 As DeskewPathVM
        Get
            Return _M1
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _M1 = value
        End Set
    End Property

    Private _M2 As DeskewPathVM
    Property M2 As DeskewPathVM
        Get
            Return _M2
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _M2 = value
        End Set
    End Property

    Private _M3 As DeskewPathVM
    Property M3 As DeskewPathVM
        Get
            Return _M3
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _M3 = value
        End Set
    End Property

    Private _M4 As DeskewPathVM
    Property M4 As DeskewPathVM
        Get
            Return _M4
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _M4 = value
        End Set
    End Property

    Private _M5 As DeskewPathVM
    Property M5 As DeskewPathVM
        Get
            Return _M5
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _M5 = value
        End Set
    End Property

    Private _M6 As DeskewPathVM
    Property M6 As DeskewPathVM
        Get
            Return _M6
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _M6 = value
        End Set
    End Property

    Private _ZeroDelayCh0 As DeskewPathVM
    Property ZeroDelayCh0 As DeskewPathVM
        Get
            Return _ZeroDelayCh0
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _ZeroDelayCh0 = value
        End Set
    End Property

    Private _ZeroDelayCh1 As DeskewPathVM
    Property ZeroDelayCh1 As DeskewPathVM
        Get
            Return _ZeroDelayCh1
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _ZeroDelayCh1 = value
        End Set
    End Property

    Private _LoopBack As DeskewPathVM
    Property LoopBack As DeskewPathVM
        Get
            Return _LoopBack
        End Get
        Private Set(ByVal value As DeskewPathVM)
            _LoopBack = value
        End Set
    End Property

    Private _ZD0PathSelected As Boolean
    ''' <summary>
    ''' These three flags raise notification only when the value actually changes. The shown code
    ''' does not link them to the IsSelected flags of ZeroDelayCh0, ZeroDelayCh1 or LoopBack.
    ''' </summary>
    Public Property ZD0PathSelected() As Boolean
        Get
            Return _ZD0PathSelected
        End Get
        Set(ByVal value As Boolean)
            If value <> _ZD0PathSelected Then
                _ZD0PathSelected = value
                onPropertyChanged("ZD0PathSelected")
            End If
        End Set
    End Property

    Private _ZD1PathSelected As Boolean
    Public Property ZD1PathSelected() As Boolean
        Get
            Return _ZD1PathSelected
        End Get
        Set(ByVal value As Boolean)
            If value <> _ZD1PathSelected Then
                _ZD1PathSelected = value
                onPropertyChanged("ZD1PathSelected")
            End If
        End Set
    End Property

    Private _LBPathSelected As Boolean
    Public Property LBPathSelected() As Boolean
        Get
            Return _LBPathSelected
        End Get
        Set(ByVal value As Boolean)
            If value <> _LBPathSelected Then
                _LBPathSelected = value
                onPropertyChanged("LBPathSelected")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Pairs a display text with a value. ToString returns DisplayValue, so a control that lists
    ''' these objects shows that text.
    ''' </summary>
    Public Class DeskewRiseTime
        Public DisplayValue As String
        Public Value As String
        Public Sub New(ByVal DisplayValue As String, ByVal Value As Double)
            Me.DisplayValue = DisplayValue
            Me.Value = Value
        End Sub
        Public Overrides Function ToString() As String
            Return DisplayValue
        End Function
    End Class

    ''' <summary>
    ''' Holds one deskew path: its name, a selection flag, a tooltip that prompts while the path is
    ''' unselected, its rise-time choices and its input and output text.
    ''' </summary>
    Public Class DeskewPathVM : Inherits ViewModelBase
        Sub New(ByVal Name As String)
            ' This writes the field directly, so no Name change notification is raised during
            ' construction.
            _name = Name
            ' _path_risetimes is already filled here because field initializers run before the
            ' constructor body. Assigning the WithEvents field also hooks
            ' _riseTimes_CurrentChanged. Each path has its own list, so each gets its own default
            ' view.
            _riseTimes = CollectionViewSource.GetDefaultView(_path_risetimes)
            ' _isSelected is already False, so no IsSelected notification fires. The setter still
            ' sets the prompt tooltip, for example "Select M0 and a RiseTime to deskew this path."
            ' for M0.
            IsSelected = False
            ' Input and Output start as "??" until something else assigns them.
            Input = "??"
            Output = "??"
        End Sub
        Private _path_risetimes As List(Of String) = New List(Of String)({"1.00 ps", "2.00 ps", "3.00 ps", "4.00 ps"})
        Private _name As String
        Property Name As String
            Get
                Return _name
            End Get
            Private Set(ByVal value As String)
                _name = value
                onPropertyChanged("Name")
            End Set
        End Property

        Private _isSelected As Boolean
        Public Property IsSelected() As Boolean
            Get
                Return _isSelected
            End Get
            Set(ByVal value As Boolean)
                If value <> _isSelected Then
                    _isSelected = value
                    onPropertyChanged("IsSelected")
                End If
                ' The tooltip is refreshed on every set, even when the flag is unchanged. A
                ' selected path gets no tooltip, and an unselected one gets the prompt naming the
                ' path.
                If _isSelected Then
                    ToolTipText = Nothing
                Else
                    ToolTipText = "Select " & _name & " and a RiseTime to deskew this path."
                End If
            End Set
        End Property

        WithEvents _riseTimes As ICollectionView
        Property RiseTimes As ICollectionView
            Get
                Return _riseTimes
            End Get
            Private Set(ByVal value As ICollectionView)
                _riseTimes = value
                onPropertyChanged("RiseTimes")
            End Set
        End Property

        ''' <summary>
        ''' Runs only when the view's current item moves, for instance through a selector
        ''' synchronized with it, so SelectedRiseTime is not filled at construction. A null current
        ''' item, when the position is before the first or after the last item, is ignored and the
        ''' previous selection is kept.
        ''' </summary>
        Private Sub _riseTimes_CurrentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _riseTimes.CurrentChanged
            Dim view = TryCast(sender, ICollectionView)
            If view IsNot Nothing Then
                If view.CurrentItem IsNot Nothing Then
                    SelectedRiseTime = view.CurrentItem
                End If
            End If
        End Sub

        Private _selectedRiseTime As String
        Property SelectedRiseTime As String
            Get
                Return _selectedRiseTime
            End Get
            Set(ByVal value As String)
                ' A VB string comparison with <> treats Nothing as equal to an empty string.
                ' Changing from Nothing to "" therefore raises no notification.
                If value <> _selectedRiseTime Then
                    _selectedRiseTime = value
                    onPropertyChanged("SelectedRiseTime")
                End If
            End Set
        End Property


        Private _toolTipText As String
        Property ToolTipText As String
            Get
                Return _toolTipText
            End Get
            Set(ByVal value As String)
                ' ToolTipText, Input and Output raise notification on every set, even when the
                ' value is the same.
                _toolTipText = value
                onPropertyChanged("ToolTipText")
            End Set
        End Property


        Private _input As String
        Property Input As String
            Get
                Return _input
            End Get
            Set(ByVal value As String)
                _input = value
                onPropertyChanged("Input")
            End Set
        End Property

        Private _output As String
        Property Output As String
            Get
                Return _output
            End Get
            Set(ByVal value As String)
                _output = value
                onPropertyChanged("Output")
            End Set
        End Property


    End Class
End Class
