''' <summary>
''' Drives a tabbed channel page: it registers the Dist and Dpll child controls and tracks which tab
''' of Tabs is selected. NextTab and PreviousTab move the selection one step, clamped at both ends,
''' and when Tabs_SelectionChanged runs, UpdateTabState recomputes the flags. Only a change to
''' IsTabLast raises TabSelectionChanged, so listeners hear about reaching or leaving the last tab.
''' </summary>
Public Class pywiz_channel1
    Inherits base_pywiz

    Private maxTab As Integer = 0

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _children.Add(Dist.Name, Dist)
        _children.Add(Dpll.Name, Dpll)

        maxTab = Tabs.Items.Count - 1
    End Sub

    Public Property IsTabFirst As Boolean = True

    Public Event TabSelectionChanged()

    Private _IsTabLast As Boolean = False

    Public Property IsTabLast As Boolean
        Get
            Return _IsTabLast
        End Get
        Set(value As Boolean)
            ' Only a real flip raises the event. With 3 tabs, moving from index 1 to 2 raises it
            ' once, while moving from 0 to 1 raises nothing.
            If value <> IsTabLast Then
                _IsTabLast = value
                RaiseEvent TabSelectionChanged()
            End If
        End Set
    End Property

    Protected Sub UpdateTabState()

        Dim index = Tabs.SelectedIndex

        ' IsTabFirst is an auto-property, so a change here raises no event.
        IsTabFirst = index = 0

        IsTabLast = index = maxTab
    End Sub

    Public Sub NextTab()
        Dim index = Tabs.SelectedIndex

        index = Math.Min(index + 1, maxTab)

        Tabs.SelectedIndex = index
    End Sub

    Public Sub PreviousTab()
        Dim index = Tabs.SelectedIndex

        index = Math.Max(index - 1, 0)

        Tabs.SelectedIndex = index

    End Sub

    Private Sub Tabs_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        UpdateTabState()
    End Sub
End Class
