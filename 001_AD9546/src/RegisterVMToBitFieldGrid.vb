' Converts a register view model into a WPF grid that draws the register's bit slices as labelled
' boxes over numbered bit columns. Convert returns a placeholder grid for a value that is not a
' register view model and a message grid for a zero-length register. Otherwise
' RegisterToBFGridSorted packs the slices into rows so that none overlap within a row. It then
' builds a label row and one backdrop row per slice row with AddDataRow, and places cells made by
' CreateCell through AddCell. Columns run from the highest bit on the left to bit 0 on the right,
' and each cell spans as many columns as its slice has bits.
Imports DortaTor.Memory
Imports DortaTor.Common
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Clock.Components.ViewModels

Public Class RegisterVMToBitFieldGrid
    Implements IValueConverter

    ''' <summary>
    ''' Orders slices by bit count, shortest first, so the row packing tries narrow slices before
    ''' wide ones.
    ''' </summary>
    Private Class SliceLengthComparer
        Implements Generic.IComparer(Of BitSlice)

        Public Function Compare(ByVal x As BitSlice, ByVal y As BitSlice) As Integer Implements Generic.IComparer(Of BitSlice).Compare
            Return x.Length.CompareTo(y.Length)
        End Function

    End Class
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim rvm As RegisterViewModel = TryCast(value, RegisterViewModel)

        If IsNothing(rvm) Then
            Return DefaultGrid()
        End If
        ' A zero length leaves no bits to lay out, so a short message replaces the grid.
        If rvm.Length = 0 Then
            Return MessageGrid("Unused or Reserved")
        End If
        Return RegisterToBFGridSorted(rvm.WrappedRegister)

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException("Method ConvertBack() is not implemented by SlicesToRegAddressString")
    End Function

    ''' <summary>
    ''' Single-row layout: it places every slice in data row 1 with no overlap check.
    ''' </summary>
    Private Function RegisterToBFGrid(ByVal Reg As Register) As Grid
        Dim g As Grid = DefaultGrid()
        g.RowDefinitions.Add(New RowDefinition)
        Dim BitMax As Integer
        For colIDX As Integer = 0 To Reg.Length - 1
            g.ColumnDefinitions.Add(New ColumnDefinition With {.MinWidth = 50, .MaxWidth = 100})
        Next
        BitMax = g.ColumnDefinitions.Count - 1
        'Add Bit Labels Row
        For col As Integer = 0 To BitMax
            ' Column col shows bit BitMax - col, so for an 8-bit register column 0 is "Bit 7".
            Dim idx As Integer = BitMax - col
            Dim tb As New TextBlock()
            tb.Text = "Bit " & idx
            tb.TextAlignment = TextAlignment.Center
            g.Children.Add(tb)
            Grid.SetRow(tb, 0)
            Grid.SetColumn(tb, col)
        Next

        AddDataRow(g)   ' Add 1st empty data row

        For Each bs As BitSlice In Reg.Slices
            Dim startBIT As Integer = bs.TargetBinding.Section.High
            AddCell(g, bs, BitMax - startBIT, 1)

        Next

        Return g

    End Function
    ''' <summary>
    ''' Greedy row packing takes slices from the front of the length-sorted list into the current
    ''' row until one overlaps a slice already in that row, and that slice starts the next row. For
    ''' example, slices [0:0], [3:1] and [7:0] give a first row holding [0:0] and [3:1] and a second
    ''' row holding [7:0].
    ''' </summary>
    Private Function RegisterToBFGridSorted(ByVal reg As Register) As Grid
        Dim g As Grid = DefaultGrid()
        Dim masterList As New List(Of BitSlice)
        Dim rowList As New List(Of List(Of BitSlice))
        Dim BitMax As Integer
        Dim rowSlices As List(Of BitSlice)
        For Each bs In reg.Slices
            masterList.Add(bs)
        Next
        masterList.Sort(New SliceLengthComparer)
        Do While masterList.Count > 0
            rowSlices = New List(Of BitSlice)
            Dim rowBits As Integer = 0
            ' The bound is fixed when the loop starts, while candidate is always the front of a
            ' list that shrinks on each removal, so this loop only caps the number of attempts.
            For i As Integer = 0 To masterList.Count - 1
                Dim candidate As BitSlice = masterList(0)
                ' An empty row never overlaps its first candidate, so while reg.Length is above
                ' zero each pass of the Do loop removes at least one slice and the loop ends.
                If (rowBits < reg.Length) And Not _SliceLocationUsed(candidate, rowSlices) Then
                    rowSlices.Add(candidate)
                    rowBits += candidate.Length
                    masterList.Remove(candidate)
                Else
                    Exit For
                End If
            Next
            If rowSlices.Count <> 0 Then rowList.Add(rowSlices)
        Loop

        g.RowDefinitions.Add(New RowDefinition)
        ' One column per register bit, each 50 to 100 units wide.
        For colIDX As Integer = 0 To reg.Length - 1
            g.ColumnDefinitions.Add(New ColumnDefinition With {.MinWidth = 50, .MaxWidth = 100})
        Next
        BitMax = g.ColumnDefinitions.Count - 1
        'Add Bit Labels Row
        For col As Integer = 0 To BitMax
            Dim idx As Integer = BitMax - col
            Dim tb As New TextBlock()
            tb.Text = "Bit " & idx
            tb.TextAlignment = TextAlignment.Center
            g.Children.Add(tb)
            Grid.SetRow(tb, 0)
            Grid.SetColumn(tb, col)
        Next
        ' Data rows start at grid row 1 because row 0 holds the bit labels. Each slice row gets
        ' its backdrop from AddDataRow before its cells are placed over it.
        For tRow As Integer = 1 To rowList.Count
            Dim slices As List(Of BitSlice) = rowList(tRow - 1)
            AddDataRow(g)
            For Each bs In slices
                Dim startBIT As Integer = bs.TargetBinding.Section.High
                ' A slice whose target high bit is 5 in an 8-bit register lands in column 7 - 5 =
                ' 2 and spans its length to the right, so [5:2] covers columns 2 to 5.
                AddCell(g, bs, BitMax - startBIT, tRow)
            Next
        Next

        Return g

    End Function
    ''' <summary>
    ''' Single-cell grid holding a shaded, wrapped message, used when there are no slices to draw.
    ''' </summary>
    Private Function MessageGrid(ByVal msg As String) As Grid
        Dim g As Grid = DefaultGrid()
        Dim b As New Border
        Dim txt As New TextBlock

        b.Background = SystemColors.ControlLightBrush
        b.Margin = New Thickness(1)
        txt.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        txt.Text = msg
        txt.TextWrapping = Windows.TextWrapping.Wrap
        txt.TextAlignment = TextAlignment.Center
        txt.Padding = New Windows.Thickness(2)
        b.Child = txt
        g.Children.Add(b)

        Return g
    End Function
    ''' <summary>
    ''' Shared base for every grid this converter returns: at least 15 high, anchored top-left, and
    ''' snapped to device pixels so the one-unit borders render sharply.
    ''' </summary>
    Private Function DefaultGrid() As Grid
        Return New Grid With {.MinHeight = 15, _
                             .HorizontalAlignment = Windows.HorizontalAlignment.Left, _
                             .VerticalAlignment = Windows.VerticalAlignment.Top, _
                             .SnapsToDevicePixels = True}

    End Function
    ''' <summary>
    ''' Adds a row of empty bordered boxes, one per column, that outline every bit position behind
    ''' the slice cells. It counts ColumnDefinitions, so the columns must exist before it is called.
    ''' </summary>
    Private Sub AddDataRow(g As Grid)
        Dim BitMax As Integer
        BitMax = g.ColumnDefinitions.Count - 1


        g.RowDefinitions.Add(New RowDefinition)
        Dim row As Integer = g.RowDefinitions.Count - 1

        For col As Integer = 0 To BitMax

            Dim b As New Border
            b.BorderBrush = Brushes.Black
            b.Background = Brushes.WhiteSmoke
            ' Only the last column gets a right edge. The others rely on the neighbour's left
            ' edge, so adjacent borders do not double up.
            If col = BitMax Then
                b.BorderThickness = New Thickness(1)

            Else
                b.BorderThickness = New Thickness(1, 1, 0, 1)
            End If

            g.Children.Add(b)
            Grid.SetColumn(b, col)
            Grid.SetRow(b, row)
        Next
    End Sub


    ''' <summary>
    ''' Places a field cell at the given row and column and spans it across the field's full length.
    ''' </summary>
    Private Sub AddCell(g As Grid, bf As BitField, col As Integer, row As Integer)
        Dim c As Grid = CreateCell(bf)

        g.Children.Add(c)
        Grid.SetRow(c, row)
        Grid.SetColumn(c, col)
        Grid.SetColumnSpan(c, bf.Length)

    End Sub

    ''' <summary>
    ''' The span is the slice's bit count, so col must be the slice's leftmost, highest-bit column.
    ''' </summary>
    Private Sub AddCell(g As Grid, slice As BitSlice, col As Integer, row As Integer)
        Dim c As Grid = CreateCell(slice)

        g.Children.Add(c)
        Grid.SetRow(c, row)
        Grid.SetColumn(c, col)
        Grid.SetColumnSpan(c, slice.Length)


    End Sub
    Private Function CreateCell(ByVal Data As BitField) As UIElement
        Dim cell As New Grid
        Dim border As New Border
        Dim txt As New TextBlock

        border.Background = SystemColors.ControlLightBrush
        border.Margin = New Thickness(1)

        txt.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        txt.Text = Data.Documentation.DisplayName
        txt.TextWrapping = Windows.TextWrapping.Wrap
        txt.TextAlignment = TextAlignment.Center
        txt.Padding = New Windows.Thickness(2)

        cell.Children.Add(border)
        cell.Children.Add(txt)
        Return cell
    End Function

    Private Function CreateCell(ByVal slice As BitSlice) As UIElement
        Dim cell As New Grid
        Dim border As New Border
        Dim txt As New TextBlock
        Dim toolTip As New ToolTip
        Dim toolTipText As New TextBlock
        ' The source binding's aggregate is cast to BitField, and its section supplies the bit
        ' range shown in the label.
        Dim bf As BitField = DirectCast(slice.SourceBinding.Aggregate, BitField)
        Dim text As String = bf.Documentation.DisplayName & " "
        ' Single-bit slices show only the name. Wider ones add the source range, so bits 7 to 4 of
        ' a field read "Name <7:4>".
        If slice.Length <> 1 Then
            ' Have to specify range
            Dim section As BitVector.Section = slice.SourceBinding.Section
            text &= "<" & section.High & ":" & section.Low & ">"
        End If
        txt.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        txt.Text = text
        txt.TextWrapping = Windows.TextWrapping.Wrap
        txt.TextAlignment = TextAlignment.Center
        txt.Padding = New Windows.Thickness(2)

        ' A tooltip is attached only when the field has external description text; it wraps and is
        ' capped at 450 wide.
        If bf.Documentation.ExternalDescription <> "" Then
            toolTipText.Text = bf.Documentation.ExternalDescription
            toolTipText.TextWrapping = TextWrapping.Wrap
            toolTipText.TextAlignment = TextAlignment.Left
            toolTip.MaxWidth = 450
            toolTip.Content = toolTipText
            txt.ToolTip = toolTip
        End If
        border.Background = SystemColors.ControlLightBrush
        border.Margin = New Thickness(1)
        border.Child = txt

        cell.Children.Add(border)
        Return cell
    End Function

    ''' <summary>
    ''' Reports whether another slice of the register has its target high or low bit inside this
    ''' slice's target range, skipping this slice itself. A slice of length 1 or less returns False
    ''' on reaching the first other slice.
    ''' </summary>
    Private Function _DoesBitSliceOverlap(ByVal bitSlice As BitSlice, ByVal reg As Register) As Boolean
        Dim highBit As Integer = bitSlice.TargetBinding.Section.High
        Dim lowBit As Integer = bitSlice.TargetBinding.Section.Low
        For Each tBitSlice As BitSlice In reg.Slices
            If ReferenceEquals(tBitSlice, bitSlice) Then
                ' Skip same object
                Continue For
            End If
            ' If bitslice was just being added
            ' IE. it is zero length in this register.
            If bitSlice.Length <= 1 Then
                Exit For
            End If
            Dim bsHigh As Integer = tBitSlice.TargetBinding.Section.High
            Dim bsLow As Integer = tBitSlice.TargetBinding.Section.Low
            ' Test if the high of the bitSlice is in the range of any bitSlice
            If (bsHigh <= highBit And bsHigh >= lowBit) Or (bsLow <= highBit And bsLow >= lowBit) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' True when an existing slice overlaps this slice's range. With this slice at [5:2], an
    ''' existing [3:0] or [7:0] counts as used.
    ''' </summary>
    Private Function _SliceLocationUsed(ByVal slice As BitSlice, ByVal slices As IEnumerable(Of BitSlice)) As Boolean
        Dim highBit As Integer = slice.TargetBinding.Section.High
        Dim lowBit As Integer = slice.TargetBinding.Section.Low
        Dim ret As Boolean = False
        For Each tBitSlice As BitSlice In slices

            Dim bsHigh As Integer = tBitSlice.TargetBinding.Section.High
            Dim bsLow As Integer = tBitSlice.TargetBinding.Section.Low
            'Test if the high OR low of either slices are the same
            If (bsHigh <= highBit And bsHigh >= lowBit) Or (bsLow <= highBit And bsLow >= lowBit) Or (highBit <= bsHigh And highBit >= bsLow) Then
                Return True
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Builds a one-line text mapping a field's source bits to the register's target bits, followed
    ''' by the field's software-defined flag.
    ''' </summary>
    Private Sub _SliceDebugInfo(ByVal slice As BitSlice)
        Dim src As BitVector.Section = slice.SourceBinding.Section
        Dim target As BitVector.Section = slice.TargetBinding.Section

        Dim bf As BitField = DirectCast(slice.SourceBinding.Aggregate, BitField)
        Dim reg As Register = DirectCast(slice.TargetBinding.Aggregate, Register)
        Dim s As String = bf.Documentation.DisplayName & _
                          " [" & src.High & ":" & src.Low & "]" & _
                          " ==> " & _
                          reg.Name & "[" & target.High & ":" & target.Low & "]" & _
                          " ; " & _
                          "Software Defined:" & bf.Implementation.IsSoftwareDefined.ToString

    End Sub
End Class
