' Wizard page that groups the input-source controls into tabs and lets the user step through only
' the tabs that are visible. The constructor registers Refs with the base, and registers AuxRefs,
' DigClkSources and AuxNcos only when the matching Globals feature is present; otherwise it
' collapses that element. It then records each TabItem's visibility in validTabIndex and stores
' the highest visible index in maxTab. NextTab and PreviousTab use that list to skip collapsed
' tabs. The selection-changed handler refreshes IsTabFirst and IsTabLast.
Imports System.Windows.Controls
Imports System.Windows

Partial Public Class pywiz_input_sources
    Inherits base_pywiz

    'Index of the last valid tab.
    Dim maxTab As UInt16 = 0
    Public Property IsTabFirst As Boolean = True
    Public Property IsTabLast As Boolean = False
    'Since the allowed ranges of tabs may change, we have to check them.
    Dim validTabIndex As New List(Of Boolean)
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _children.Add(Refs.Name, Refs)
        If Globals.HasAuxRefs Then
            _children.Add(AuxRefs.Name, AuxRefs)
        Else
            AuxRefs.Visibility = Windows.Visibility.Collapsed
        End If
        If Globals.HasDigitizedClocking Then
            _children.Add(DigClkSources.Name, DigClkSources)
        Else
            DigClkSources.Visibility = Windows.Visibility.Collapsed
        End If
        If Globals.HasAuxNcos Then
            _children.Add(AuxNcos.Name, AuxNcos)
        Else
            AuxNcos.Visibility = Windows.Visibility.Collapsed
        End If
        'Mark which tabs are visible and therefore valid
        For Each ti As TabItem In Tabs.Items
            If ti.Visibility = Windows.Visibility.Visible Then
                validTabIndex.Add(True)
            Else
                validTabIndex.Add(False)
            End If
        Next
        ' Example: visibilities [True, True, False, True] give maxTab = 3.
        maxTab = validTabIndex.LastIndexOf(True)
    End Sub

    Protected Sub UpdateTabState()
        Dim selected As Integer = Tabs.SelectedIndex
        IsTabFirst = (selected = 0)
        ' IsTabFirst is tied to index 0, while IsTabLast is tied to the last visible tab.
        IsTabLast = (selected = maxTab)
    End Sub

    Public Sub NextTab()
        Dim selected As Integer = Tabs.SelectedIndex
        ' From index 1 with [True, True, False, True], index 2 is skipped and 3 is selected.
        ' Already at maxTab, the loop does not run and the selection is unchanged.
        While selected < maxTab
            selected += 1
            If validTabIndex(selected) Then Exit While
        End While
        Tabs.SelectedIndex = selected
    End Sub

    Public Sub PreviousTab()
        Dim selected As Integer = Tabs.SelectedIndex
        ' Stops at 0 even if tab 0 is not marked valid.
        While selected > 0
            selected -= 1
            If validTabIndex(selected) Then Exit While
        End While
        Tabs.SelectedIndex = selected
    End Sub

    Private Sub Tabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdateTabState()
    End Sub

End Class
