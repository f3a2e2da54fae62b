Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media

Imports DORMELIA.Evaluation.Clock.Memory.ViewModels

Imports DortaTor.Common
Imports DortaTor.Memory
Imports DortaTor.Memory.Wpf

Namespace Clock.Memory.ViewModels
''' <summary>
''' Builds a grid whose header row holds bit numbers, highest bit on the left, with one or more data
''' rows of field cells beneath it. A null or non-DORMELIA view model gives an empty grid, and a
''' zero-length register gives a message.
''' </summary>
Public Class DORMELIARegisterVMToGrid
    Implements System.Windows.Data.IValueConverter

    Private Class SliceLengthComparer
        Implements IComparer(Of BitSlice)
        Public Function Compare(x As BitSlice, y As BitSlice) As Integer Implements IComparer(Of BitSlice).Compare
            ' Shorter slices sort first.
            Return x.Length.CompareTo(y.Length)
        End Function
    End Class

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim regVM = TryCast(value, DORMELIARegisterViewModel)
        If IsNothing(regVM) Then
            Return DefaultGrid()
        Else
            If regVM.Length = 0 Then
                Return MessageGrid("Unused or Reserved")
            Else
                ' The sorted layout puts overlapping slices on separate rows instead of stacking
                ' them in one cell.
                Return RegisterToBFGridSorted(regVM.WrappedRegister)
            End If
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException("Method ConvertBack() is not implemented by SlicesToRegAddressString")
    End Function

    ''' <summary>
    ''' Places every slice in grid row 1, so slices covering the same bits share that row.
    ''' </summary>
    Private Function RegisterToBFGrid(ByVal Reg As Register) As Grid
        Dim resultGrid As Grid = DefaultGrid()
        resultGrid.RowDefinitions.Add(New RowDefinition())

        For i As Integer = 0 To Reg.Length - 1
            Dim col As New ColumnDefinition
            col.MinWidth = 50.0
            col.MaxWidth = 100.0
            resultGrid.ColumnDefinitions.Add(col)
        Next

        'draw the header cells with the bit index numbers in them
        Dim hCols As Integer = resultGrid.ColumnDefinitions.Count - 1
        For i As Integer = 0 To hCols
            ' Column i shows bit hCols - i. With 8 columns, column 0 is Bit 7 and column 7 is Bit
            ' 0.
            Dim j As Integer = hCols - i
            Dim tb As New TextBlock
            tb.Text = "Bit " & j
            tb.TextAlignment = TextAlignment.Center
            resultGrid.Children.Add(tb)
            Grid.SetRow(tb, 0) : Grid.SetColumn(tb, i)
        Next

        'give us a new row to put data all over
        AddDataRow(resultGrid)

        For Each slice In Reg.Slices
            Dim col As Integer = slice.TargetBinding.Section.High()
            ' A slice starts at the column of its high bit and spans toward lower bits. For
            ' example, High 5 with Length 3 in an 8-bit register starts at column 2 and covers
            ' bits 5 to 3.
            AddCell(resultGrid, slice, hCols - col, 1)
        Next

        Return resultGrid
    End Function

    Private Function RegisterToBFGridSorted(ByVal Reg As Register) As Grid
        Dim resultGrid As Grid = DefaultGrid()
        Dim unsortedSlices As New List(Of BitSlice)
        Dim sortedSlices As New List(Of List(Of BitSlice))()

        For Each s As BitSlice In Reg.Slices
            unsortedSlices.Add(s)
        Next

        ' Sort the list of slices by length
        unsortedSlices.Sort(New SliceLengthComparer)

        ' Iterate the unsorted list and transfer the slices to the sorted list.
        ' Consider slices that do not overlap to be equal to prevent promotion
        ' to a different line.
        While unsortedSlices.Count > 0
            ' Each pass fills one row from the front of the remaining list. It stops at the first
            ' slice that overlaps a slice already in the row, or once usedBits reaches the
            ' register length.
            Dim rowOfSlices As New List(Of BitSlice)
            Dim usedBits As Integer = 0
            For i As Integer = 0 To unsortedSlices.Count - 1
                ' Always takes item 0 because each accepted slice is removed, which moves the next
                ' candidate to the front.
                Dim slice As BitSlice = unsortedSlices.Item(0)
                ' VB And does not short-circuit, so _SliceLocationUsed is called even when the bit
                ' budget is already used up.
                If usedBits < Reg.Length And Not _SliceLocationUsed(slice, rowOfSlices) Then
                    rowOfSlices.Add(slice)
                    usedBits = usedBits + slice.Length
                    unsortedSlices.Remove(slice)
                Else
                    Exit For
                End If
            Next
            ' Don't put a bunch of empty rows into the grid
            If rowOfSlices.Count <> 0 Then
                sortedSlices.Add(rowOfSlices)
            End If
        End While

        ' Set up the grid's row and columns
        resultGrid.RowDefinitions.Add(New RowDefinition())

        For i As Integer = 0 To Reg.Length - 1
            Dim col As New ColumnDefinition
            col.MinWidth = 50.0
            col.MaxWidth = 100.0
            resultGrid.ColumnDefinitions.Add(col)
        Next

        ' Add bit numbers to top row
        Dim hCols As Integer = resultGrid.ColumnDefinitions.Count - 1
        For i As Integer = 0 To hCols
            Dim j As Integer = hCols - i
            Dim tb As New TextBlock
            tb.Text = "Bit " & j
            tb.TextAlignment = TextAlignment.Center
            resultGrid.Children.Add(tb)
            Grid.SetRow(tb, 0)
            Grid.SetColumn(tb, i)
        Next

        ' Now iterate through the sorted lists of slices and draw the result
        For row As Integer = 1 To sortedSlices.Count()
            Dim slices As List(Of BitSlice) = sortedSlices(row - 1)
            ' The background row is added before the slice cells; later Grid children draw on top,
            ' so the cells cover it.
            AddDataRow(resultGrid)
            For Each slice In slices
                Dim col As Integer = slice.TargetBinding.Section.High()
                AddCell(resultGrid, slice, hCols - col, row)
            Next
        Next

        Return resultGrid
    End Function

    '------- Grid generation code ------

    Private Function MessageGrid(ByVal msg As String) As Grid
        Dim resultGrid As Grid = DefaultGrid()

        Dim b As New Border
        Dim tb As New TextBlock

        b.Background = SystemColors.ControlLightBrush
        b.Margin = New Thickness(1.0)

        tb.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        tb.Text = msg
        tb.TextWrapping = TextWrapping.Wrap
        tb.TextAlignment = TextAlignment.Center
        tb.Padding = New Thickness(2.0)

        b.Child = tb

        resultGrid.Children.Add(b)

        Return resultGrid
    End Function

    Private Function DefaultGrid() As Grid
        ' Left and top alignment keep the grid at its natural size instead of stretching it to
        ' fill the container.
        Return New Grid() With {.MinHeight = 15,
                                .HorizontalAlignment = Windows.HorizontalAlignment.Left,
                                .VerticalAlignment = Windows.VerticalAlignment.Top,
                                .SnapsToDevicePixels = True}
    End Function

    Private Sub AddDataRow(ByVal g As Grid)
        'assumes the # of cols and rows is already set in the grid
        Dim maxCol As Integer = g.ColumnDefinitions.Count - 1
        g.RowDefinitions.Add(New RowDefinition)
        Dim r As Integer = g.RowDefinitions.Count - 1

        For j As Integer = 0 To maxCol
            Dim b As New Border
            b.BorderBrush = Brushes.Black
            b.Background = Brushes.WhiteSmoke
            ' Only the last column gets a right border, so neighbouring borders share a single
            ' 1-pixel line.
            If j = maxCol Then b.BorderThickness = New Thickness(1.0) Else b.BorderThickness = New Thickness(1, 1, 0, 1)
            g.Children.Add(b)
            Grid.SetColumn(b, j) : Grid.SetRow(b, r)
        Next
    End Sub

    Private Sub AddCell(ByVal g As Grid, ByVal bf As BitField, ByVal col As Integer, ByVal row As Integer)
        Dim cell As Grid = CreateCell(bf)
        g.Children.Add(cell)

        Grid.SetRow(cell, row)
        Grid.SetColumn(cell, col)
        Grid.SetColumnSpan(cell, bf.Length)
    End Sub

    Private Sub AddCell(ByVal g As Grid, ByVal slice As BitSlice, ByVal col As Integer, ByVal row As Integer)
        Dim cell As Grid = CreateCell(slice)
        g.Children.Add(cell)

        Grid.SetRow(cell, row)
        Grid.SetColumn(cell, col)
        Grid.SetColumnSpan(cell, slice.Length)
    End Sub

    Private Function CreateCell(ByVal field As BitField) As UIElement
        Dim cellGrid As New Grid

        Dim b As New Border
        Dim tb As New TextBlock

        b.Background = SystemColors.ControlLightBrush
        b.Margin = New Thickness(1.0)

        tb.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        tb.Text = field.Documentation.DisplayName
        tb.TextWrapping = TextWrapping.Wrap
        tb.TextAlignment = TextAlignment.Center
        tb.Padding = New Thickness(2.0)

        cellGrid.Children.Add(b)
        cellGrid.Children.Add(tb)

        Return cellGrid
    End Function

    Private Function CreateCell(ByVal slice As BitSlice) As UIElement
        Dim cellGrid As New Grid

        Dim b As New Border
        Dim tb As New TextBlock
        Dim tt As New ToolTip
        Dim ttTb As New TextBlock

        ' CType throws InvalidCastException if the source aggregate is not a BitField.
        Dim field = CType(slice.SourceBinding.Aggregate, BitField)
        Dim displayName = field.Documentation.DisplayName & " "

        ' Single-bit slices show only the name. Wider slices add the field's own source range, for
        ' example "Name <7:4>", which can differ from the register bit positions.
        If slice.Length <> 1 Then
            With slice.SourceBinding.Section
                displayName = displayName + "<" & .High & ":" & .Low & ">"
            End With

        End If

        tb.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        tb.Text = displayName
        tb.TextWrapping = TextWrapping.Wrap
        tb.TextAlignment = TextAlignment.Center
        tb.Padding = New Thickness(2.0)

        'Set Tooltip
        If field.Documentation.ExternalDescription <> "" Then
            ttTb.Text = field.Documentation.ExternalDescription
            ttTb.TextWrapping = TextWrapping.Wrap
            ttTb.TextAlignment = TextAlignment.Left
            ' The fixed maximum width lets long descriptions wrap instead of forming one wide
            ' line.
            tt.MaxWidth = 450
            tt.Content = ttTb
            tb.ToolTip = tt
        End If

        b.Background = SystemColors.ControlLightBrush
        b.Margin = New Thickness(1.0)
        b.Child = tb

        cellGrid.Children.Add(b)

        Return cellGrid
    End Function

    Private Function _DoesBitSliceOverlap(ByVal bitSlice As BitSlice, ByVal reg As Register) As Boolean

        ' Iterate the Slices from a given register to determine if the bitSlice
        ' given overlaps with any of the other slices. Slices are considered to
        ' be equal if the system message is returned for the given slice.

        For Each slice As BitSlice In reg.Slices
            If Not ReferenceEquals(slice, bitSlice) Then
                If bitSlice.Length > 1 Then
                    If (slice.TargetBinding.Section.High <= bitSlice.TargetBinding.Section.High And
                        slice.TargetBinding.Section.High >= bitSlice.TargetBinding.Section.Low) Or
                       (slice.TargetBinding.Section.Low <= bitSlice.TargetBinding.Section.High And
                        slice.TargetBinding.Section.Low >= bitSlice.TargetBinding.Section.Low) Then
                        Return True
                    End If
                End If
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Reports True when some s shares a bit with slice's bit range. For example, slice 7..4
    ''' against s 5..2 is used because bits 5..4 lie in both, and so is slice 5..4 against s 7..2.
    ''' </summary>
    Private Function _SliceLocationUsed(ByVal slice As BitSlice,
                                        ByVal slices As IEnumerable(Of BitSlice)) As Boolean
        ' Iterate slices in order to determine if a given slice has the range
        ' of bits in another slice in the enumerable. 
        Dim bUsed As Boolean = False
        For Each s As BitSlice In slices
            If s.TargetBinding.Section.Low <= slice.TargetBinding.Section.High And
               s.TargetBinding.Section.High >= slice.TargetBinding.Section.Low Then
                bUsed = True
                Exit For
            End If
        Next
        Return bUsed
    End Function

    Private Sub _SliceDebugInfo(ByVal slice As BitSlice)
        Dim srcBvs As BitVector.Section = slice.SourceBinding.Section
        Dim dstBvs As BitVector.Section = slice.TargetBinding.Section
        Dim srcBf As BitField = CType(slice.SourceBinding.Aggregate, BitField)
        Dim destReg As Register = CType(slice.TargetBinding.Aggregate, Register)

        Dim s As String = srcBf.Documentation.DisplayName & " " &                           ' Field Name
                          "[" & srcBvs.High & ":" & srcBvs.Low & "] ==> " &                ' Source Targeted
                          destReg.Name & "[" & dstBvs.High & ":" & dstBvs.Low & "] ; " &   ' Destination
                          "Software Defined:" & srcBf.Implementation.IsSoftwareDefined.ToString()

    End Sub
End Class
End Namespace
