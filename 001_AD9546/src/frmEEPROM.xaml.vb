' A WPF window that edits an EEPROM programming sequence held in vScratch, shows it as eeprom_tb
' items in the scratchpad list box, and writes it to the device through DevCommWrapper bitfields.
' Each sequence entry is either a data entry, whose first byte is a length below &H80 followed by
' the register start address low and high bytes, or a single opcode byte of &H80 or above. The
' add, remove and clear handlers change the list box and vScratch at the same index so the two
' stay aligned, and read_scratchpad rebuilds the list box from vScratch. Saving runs a state
' machine that copies vScratch entries into device sequence slots block by block and triggers an
' EEPROM save after each block. parse_scratchpad inspects and rewrites only the list box items,
' adding calibration register writes when the user agrees.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class frmEEPROM
    ''' <summary>
    ''' Gives access to the EEPROM bitfield descriptors whose UniqueName strings are passed to
    ''' DevCommWrapper and to the status controls.
    ''' </summary>
    Public apiBase As New Container("", "", "", Nothing)
    Public vScratch As VirtualScratchpad
    Public deviceScratchAddr As UInt32 = &H2E10
    ''' <summary>
    ''' Size of one device sequence block. The save state machine compares each entry's length
    ''' against the space left, deviceScratchSize - daddr.
    ''' </summary>
    Public deviceScratchSize As UInt32 = 15 '4 byte words

    ''' <summary>
    ''' Copies the array into an ArrayList, removes the first element equal to objElement, and
    ''' returns a new array of objType. If the element is absent, the result holds the same elements
    ''' as the input.
    ''' </summary>
    Public Function RemoveElementFromArray(ByVal objArray As Array, ByVal objElement As Object, ByVal objType As Type) As Object
        'Creates a new array list with the old array
        Dim objNewArray As New ArrayList(objArray)
        'Removes array element from array list
        objNewArray.Remove(objElement)
        'returns the ArrayList to an array
        Return objNewArray.ToArray(objType)
    End Function

    ''' <summary>
    ''' vScratch must be created and filled with defaults before read_scratchpad runs, because
    ''' read_scratchpad enumerates vScratch to build the list box.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        vScratch = New VirtualScratchpad()

        ' Checking rb_data raises its Checked handler, which enables gb_data and unchecks the
        ' other two instruction types.
        rb_data.IsChecked = 1
        reg_start._sibling = reg_stop

        Dim i As UInt16
        ' Adds 15 items, "Set Condition 1" to "Set Condition 15", so list index n stands for
        ' condition n + 1. tb_generate relies on this mapping.
        For i = 1 To &HF
            condition.Items.Add("Set Condition " & i.ToString())
        Next

        vScratch.PopulateDefaults()
        read_scratchpad() 'Double check it's there...

        ' Each status control is bound to one EEPROM bitfield and initialised. The Closing handler
        ' releases these same five bindings.
        tb_eeprom_condition._conditionbf = {apiBase.eeprom.nv_condition.UniqueName}
        tb_eeprom_condition.initializeBFStates(False)

        eeprom_save._powerbf = {apiBase.eeprom.nv_status_save.UniqueName}
        eeprom_save.initializeBFStates(False)

        eeprom_load._powerbf = {apiBase.eeprom.nv_status_load.UniqueName}
        eeprom_load.initializeBFStates(False)

        eeprom_fault._powerbf = {apiBase.eeprom.nv_status_fault.UniqueName}
        eeprom_fault.initializeBFStates(False)

        eeprom_crc_fault._powerbf = {apiBase.eeprom.nv_status_fault_crc.UniqueName}
        eeprom_crc_fault.initializeBFStates(False)

        ' Selects the first entry so the add-above and add-below buttons start from a defined
        ' position.
        scratchpad.SelectedIndex = 0
    End Sub

    'Reads values from data array and outputs to scratchpad
    Public Sub read_scratchpad()
        scratchpad.Items.Clear()

        Dim arr As Array
        Dim addr_hi As UShort = 0, addr_lo As UShort = 0
        Dim reg_val As UInt16 = 0

        Dim entry As eeprom_tb

        For i As Integer = 0 To vScratch.Length() - 1

            entry = New eeprom_tb
            arr = vScratch.EntryGet(i)
            reg_val = arr(0)
            ' Bytes of &H80 and above are opcodes. A value with no branch below, such as &H95, is
            ' still marked as an opcode but gets no _opcode text.
            If (reg_val >= &H80) Then
                entry._type = 1 'op_code
                If reg_val = &H80 Then
                    entry._opcode = "IO Update"
                ElseIf reg_val = &H90 Then
                    entry._opcode = "Calibrate all PLLs"
                ElseIf reg_val = &H91 Then
                    entry._opcode = "Calibrate SYSCLK"
                ElseIf reg_val = &H92 Then
                    entry._opcode = "Calibrate all APLLs"
                ElseIf reg_val = &H93 Then
                    entry._opcode = "Calibrate APLL0"
                ElseIf reg_val = &H94 Then
                    entry._opcode = "Calibrate APLL1"
                ElseIf reg_val = &H98 Then
                    entry._opcode = "Free run all Channels"
                ElseIf reg_val = &H99 Then
                    entry._opcode = "Free run Channel 0"
                ElseIf reg_val = &H9A Then
                    entry._opcode = "Free run Channel 1"
                ElseIf reg_val = &HA0 Then
                    entry._opcode = "Sync all Channels"
                ElseIf reg_val = &HA1 Then
                    entry._opcode = "Sync Channel 0"
                ElseIf reg_val = &HA2 Then
                    entry._opcode = "Sync Channel 1"
                ElseIf reg_val = &HB0 Then
                    entry._opcode = "Clear all Conditions"
                ElseIf (reg_val > &HB0) And (reg_val < &HC0) Then
                    entry._opcode = "Conditional Tag " + (reg_val - &HB0).ToString()
                ElseIf reg_val = &HFE Then
                    entry._opcode = "Pause Programming Sequence"
                    entry._val = reg_val
                    scratchpad.Items.Add(entry)
                    entry._update_text()
                    Continue For
                ElseIf reg_val = &HFF Then
                    entry._opcode = "End Programming Sequence"
                    entry._val = reg_val
                    scratchpad.Items.Add(entry)
                    entry._update_text()
                    Continue For
                End If
            Else
                ' Data entries read bytes 1 and 2 as the address low and high bytes, so EntryGet
                ' must return at least three elements for them. _reg_stop is left unset here.
                entry._length = reg_val
                addr_lo = arr(1)
                addr_hi = arr(2)
                entry._reg_start = addr_hi * 256 + addr_lo
            End If
            entry._val = reg_val
            scratchpad.Items.Add(entry)

            entry._update_text()
        Next

    End Sub

    'Create tb object based on current UI parameters
    'RegStartMSByte also available...
    Private Function tb_generate() As eeprom_tb
        Dim entry As New eeprom_tb

        ' For a data entry the length is stop minus start, so a start of &H100 and a stop of &H10F
        ' give a length of &H0F.
        If (rb_data.IsChecked) Then
            entry._length = reg_stop._current_val - reg_start._current_val
            entry._reg_start = reg_start._current_val
            entry._reg_stop = reg_stop._current_val
            entry._update_text()
        ElseIf (rb_opcode.IsChecked) Then
            entry._type = 1

            ' A position in this array is the Opcodes selection index: index 0 gives &H80, 12
            ' gives &HFE and 13 gives &HFF.
            Dim op_opts As UInt16() = {&H80, &H90, &H91, &H92, &H93, &H94, _
                                       &H98, &H99, &H9A, _
                                       &HA0, &HA1, &HA2, _
                                       &HFE, &HFF}
            entry._val = CInt(op_opts(Opcodes.SelectedIndex))
            entry._update_opcode(entry._val)
        ElseIf (rb_cond.IsChecked) Then
            entry._type = 1

            ' Item "Set Condition 1" (index 0) gives &HB1, index 14 gives &HBF.
            entry._val = &HB1 + condition.SelectedIndex
            entry._update_opcode(entry._val)
        End If

        entry._update_text()
        ' If no radio button is checked, the entry is returned with its default values.
        Return entry
    End Function

    Private Sub btn_instr_add_above_Click(sender As Object, e As RoutedEventArgs) Handles btn_instr_add_above.Click
        ' With no selection, the new entry goes to the top.
        Dim index As Integer = scratchpad.SelectedIndex
        Dim entry As New eeprom_tb

        If (index = -1) Then
            index = 0
        End If

        entry = tb_generate()

        ' The same index is used for the list box and for vScratch so both sequences keep matching
        ' positions.
        scratchpad.Items.Insert(index, entry)

        If (entry._type = 1) Then
            vScratch.EntryInsert(index, entry._val)
        Else
            ' Data entries are stored as length, address low byte and address high byte, the
            ' layout that read_scratchpad decodes.
            vScratch.EntryInsert(index, entry._length, entry.RegStartLSByte(), entry.RegStartMSByte())
        End If
    End Sub

    Private Sub btn_instr_add_below_Click(sender As Object, e As RoutedEventArgs) Handles btn_instr_add_below.Click
        Dim index As Integer = scratchpad.SelectedIndex
        Dim entry As New eeprom_tb
        ' With no selection, the entry is appended at the end; otherwise it goes just after the
        ' selected item.
        If (index = -1) Then
            index = scratchpad.Items.Count
        Else
            index = index + 1
        End If
        entry = tb_generate()

        scratchpad.Items.Insert(index, entry)

        If (entry._type = 1) Then
            vScratch.EntryInsert(index, entry._val)
        Else
            vScratch.EntryInsert(index, entry._length, entry.RegStartLSByte(), entry.RegStartMSByte())
        End If
    End Sub

    Private Sub btn_instr_remove_Click(sender As Object, e As RoutedEventArgs) Handles btn_instr_remove.Click
        If scratchpad.SelectedIndex <> -1 Then
            ' The index is captured before removal so the same position can be reselected, which
            ' selects the item that moved up, and so vScratch drops the entry at the matching
            ' position.
            Dim index As UInt32 = scratchpad.SelectedIndex
            scratchpad.Items.Remove(scratchpad.SelectedItem)
            scratchpad.SelectedIndex = index
            vScratch.EntryRemove(index)
        End If
    End Sub

    Private Sub btn_scratchpad_clear_Click(sender As Object, e As RoutedEventArgs) Handles btn_scratchpad_clear.Click
        ' Both stores are cleared together to keep their indices aligned.
        vScratch.Clear()
        scratchpad.Items.Clear()
    End Sub

    Private Sub btn_scratchpad_use_default_Click(sender As Object, e As RoutedEventArgs) Handles btn_scratchpad_use_default.Click
        ' Resets both stores, reloads the default sequence into vScratch, then rebuilds the list
        ' from it.
        vScratch.Clear()
        scratchpad.Items.Clear()

        vScratch.PopulateDefaults()

        read_scratchpad()
    End Sub

    ''' <summary>
    ''' Each Checked handler enables its own group and unchecks the other two, whose Unchecked
    ''' handlers grey out their groups. As a result, only one input group is usable at a time.
    ''' </summary>
    Private Sub rb_data_Checked(sender As Object, e As RoutedEventArgs) Handles rb_data.Checked
        gb_state(gb_data, True)
        rb_opcode.IsChecked = False
        rb_cond.IsChecked = False
    End Sub

    Private Sub rb_data_Unchecked(sender As Object, e As RoutedEventArgs) Handles rb_data.Unchecked
        gb_state(gb_data, False)
    End Sub

    Private Sub rb_opcode_Checked(sender As Object, e As RoutedEventArgs) Handles rb_opcode.Checked
        gb_state(gb_opcode, True)
        rb_data.IsChecked = False
        rb_cond.IsChecked = False
    End Sub

    Private Sub rb_opcode_Unchecked(sender As Object, e As RoutedEventArgs) Handles rb_opcode.Unchecked
        gb_state(gb_opcode, False)
    End Sub

    Private Sub rb_cond_Checked(sender As Object, e As RoutedEventArgs) Handles rb_cond.Checked
        gb_state(gb_cond, True)
        rb_data.IsChecked = False
        rb_opcode.IsChecked = False
    End Sub

    Private Sub rb_cond_Unchecked(sender As Object, e As RoutedEventArgs) Handles rb_cond.Unchecked
        gb_state(gb_cond, False)
    End Sub

    ''' <summary>
    ''' Enables or disables a group and shows the state through its colours: black when enabled,
    ''' dark gray when disabled.
    ''' </summary>
    Private Sub gb_state(ByVal gb As GroupBox, ByVal state As Boolean)
        gb.IsEnabled = state

        If (state = True) Then
            gb.BorderBrush = Media.Brushes.Black
            gb.Foreground = Media.Brushes.Black
        Else
            gb.BorderBrush = Media.Brushes.DarkGray
            gb.Foreground = Media.Brushes.DarkGray
        End If
    End Sub


    ''' <summary>
    ''' Releases the bitfield bindings set up in the constructor for the same five status controls.
    ''' </summary>
    Private Sub eeprom_window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        tb_eeprom_condition.disassociateBitfields()
        eeprom_save.disassociateBitfields()
        eeprom_load.disassociateBitfields()
        eeprom_fault.disassociateBitfields()
        eeprom_crc_fault.disassociateBitfields()
    End Sub

    ''' <summary>
    ''' Returns -1 when the user accepted the automatic additions but the sequence could not be
    ''' rebuilt, and 0 otherwise. It reads and changes only scratchpad.Items, not vScratch.
    ''' </summary>
    Private Function parse_scratchpad()
        Dim calRegWritten(4) As Boolean 'Reg Settings
        Dim calOpcodeUsed(5) As Boolean 'opcode settings
        Dim reftrig_start As Boolean = False
        Dim dp_reftrig_start_index() As Integer = {-1, -1}
        ' 500 serves as a position beyond any list item until a calibration opcode is found. It
        ' then holds the earliest such opcode's index, where the calibration writes are inserted.
        Dim op_trig_index As Integer = 500
        ' Counts sequence bytes: each opcode adds 1 and each data entry adds 3, matching the
        ' stored entry sizes.
        Dim length_cnt As Integer = 0
        Dim i As Integer

        ' Find LVDS REF settings
        ' Also find where to put reference trigger setting
        For Each ed As eeprom_tb In scratchpad.Items
            If ed._val >= &H80 Then 'Op Code!
                length_cnt += 1
                'Check for Cal Refs Op
                If ed._val = &H90 Then
                    'REFFAST/REFSLOW
                    calOpcodeUsed(0) = true

                    Dim index As Integer = scratchpad.Items.IndexOf(ed)
                    If index < op_trig_index Then
                        op_trig_index = index
                    End If
                ElseIf (ed._val >= &H92 And ed._val <= &H96) Then
                    Dim index As Integer = scratchpad.Items.IndexOf(ed)
                    If index < op_trig_index Then
                        op_trig_index = index
                    End If
                    ' The low nibble picks the flag: &H92 sets calOpcodeUsed(2) and &H95 sets
                    ' calOpcodeUsed(5).
                    calOpcodeUsed(ed._val And &HF) = true
                End If
            Else
                length_cnt += 3
                ' Records where the &HA00 and &HA20 data entries sit, whether an &HB00 write
                ' exists, and which of the five calibration register addresses (&HFFF, &H1488,
                ' &H1588, &H1688, &H1788) are written.
                If ed._reg_start = &HA00 Then
                    dp_reftrig_start_index(0) = scratchpad.Items.IndexOf(ed)
                ElseIf ed._reg_start = &HA20 Then
                    dp_reftrig_start_index(1) = scratchpad.Items.IndexOf(ed)
                ElseIf ed._reg_start = &HB00 Then
                    reftrig_start = True
                ElseIf (ed._reg_start >= &HFFF) Then
                    If ed._reg_start = &HFFF Then
                        calRegWritten(0) = True
                    ElseIf ed._reg_start = &H1488 Then
                        calRegWritten(1) = True
                    ElseIf ed._reg_start = &H1588 Then
                        calRegWritten(2) = True
                    ElseIf ed._reg_start = &H1688 Then
                        calRegWritten(3) = True
                    ElseIf ed._reg_start = &H1788 Then
                        calRegWritten(4) = True
                    End If
                End If
            End If
        Next

        ' Writes are needed when there is no &HB00 entry or no &HFFF write. If opcode flag 0 or 1
        ' is set, all five calibration registers are required. Otherwise each flag from 2 to 5
        ' requires its own register: for example, with only &H93 used and &HFFF written but &H1588
        ' missing, flag 3 checks calRegWritten(2) and sets res_needed.
        Dim res_needed As Boolean = False
        If Not reftrig_start Then res_needed = True
        If Not calRegWritten(0) Then
            res_needed = True
        ElseIf (calOpcodeUsed(0) Or calOpcodeUsed(1)) Then
            For i = 0 To calRegWritten.Length - 1
                If (calRegWritten(i) = False) Then
                    res_needed = True
                End If
            Next
        Else
            If (calOpcodeUsed(2)) Then res_needed = res_needed Or Not calRegWritten(1)
            If (calOpcodeUsed(3)) Then res_needed = res_needed Or Not calRegWritten(2)
            If (calOpcodeUsed(4)) Then res_needed = res_needed Or Not calRegWritten(3)
            If (calOpcodeUsed(5)) Then res_needed = res_needed Or Not calRegWritten(4)
        End If

        If (res_needed) Then
            If (MsgBox("The appropriate calibration reference settings are not detected." & vbNewLine & "Would you like to include the appropriate register writes?", MsgBoxStyle.YesNo + MsgBoxStyle.Information, "EEPROM Burn Warning") = MsgBoxResult.Yes) Then

                ' Before we go, we want to reorder the refer trigger settings sequence.
                If (length_cnt > 77) Then 'only space for 19.5 triggers. ;-)
                    Dim deb As eeprom_tb, db As eeprom_tb
                    If (dp_reftrig_start_index(1) <> -1 And dp_reftrig_start_index(0) <> -1) Then
                        deb = scratchpad.Items.Item(dp_reftrig_start_index(0))
                        db = scratchpad.Items.Item(dp_reftrig_start_index(1))

                        ' Extends the &HA00 entry's length by &H20 beyond the &HA20 entry's length
                        ' so that one entry spans both blocks. The &HA20 entry is then removed.
                        deb._length = db._length + &H20
                        scratchpad.Items.Remove(deb)
                        scratchpad.Items.Item(dp_reftrig_start_index.Min()) = deb
                        deb._update_text()
                        scratchpad.Items.Remove(db)
                        ' When both merged entries lay before the insertion point, removing one
                        ' item shifts that point up by one.
                        If (dp_reftrig_start_index.Max() < op_trig_index) Then
                            op_trig_index = op_trig_index - 1
                        End If

                        Dim entry As eeprom_tb = Nothing

                        ' An existing &H800 entry is reused as the one-byte &HB00 write and moved
                        ' to the top, which avoids adding bytes.
                        For Each di As eeprom_tb In scratchpad.Items
                            If (di._reg_start = &H800) Then
                                entry = di
                                Exit For
                            End If
                        Next

                        If (IsNothing(entry)) Then
                            If (length_cnt > 80) Then
                                MsgBox("Unfortunately, the Bandgap settings could not added to the EEPROM scratchpad automatically." & vbNewLine & _
                                       "Please contact Fabrikam Semiconductor directly for help resolving this issue at:" & vbNewLine & _
                                       "http://support.fabrikam.example/community/clock_and_timing", MsgBoxStyle.OkCancel + MsgBoxStyle.Information, "EEPROM Scratchpad Warning")
                            Else
                                ' With no &H800 entry and at most 80 bytes, a new one-byte &HB00
                                ' write is put at the top, and the insertion point moves down by
                                ' one.
                                entry = New eeprom_tb
                                entry._reg_start = &HB00
                                entry._length = 1
                                entry._update_text()
                                scratchpad.Items.Insert(0, entry)
                                op_trig_index += 1
                            End If
                        Else
                            scratchpad.Items.Remove(entry)
                            entry._reg_start = &HB00
                            entry._length = 1
                            entry._update_text()
                            scratchpad.Items.Insert(0, entry)
                        End If

                    Else
                        MsgBox("Unfortunately, the requested custom EEPROM scratchpad sequence cannot be automatically generated." & vbNewLine & _
                                   "Please contact Fabrikam Semiconductor directly for help resolving this issue at:" & vbNewLine & _
                                   "http://support.fabrikam.example/community/clock_and_timing", MsgBoxStyle.OkCancel + MsgBoxStyle.Information, "EEPROM Scratchpad Warning")
                        Return -1
                    End If
                Else
                    ' When space allows, a one-byte &HB00 write is simply added at the top.
                    Dim entry As New eeprom_tb
                    entry._reg_start = &HB00
                    entry._length = 1
                    entry._update_text()
                    scratchpad.Items.Insert(0, entry)
                    op_trig_index += 1
                End If

                ' Each entry is inserted at the same index, pushing the earlier ones down, so the
                ' final order is &HFFF, then &H1488, &H1588, &H1688, &H1788 (i = 4 down to 1 gives
                ' &H1888 - (i << 8)), then IO Update just before the first calibration opcode.
                For i = 0 To 5
                    Dim entry As New eeprom_tb
                    If (i = 0) Then
                        entry._type = 1
                        entry._val = &H80
                        entry._update_opcode(&H80)
                    ElseIf (i = 5) Then
                        entry._reg_start = &HFFF
                        entry._reg_stop = &HFFF
                    Else
                        entry._reg_start = &H1888 - (i << 8)
                        entry._reg_stop = &H1888 + (i << 8)
                    End If
                    entry._update_text()
                    scratchpad.Items.Insert(op_trig_index, entry)
                Next
            End If
        End If
        Return 0
    End Function

#Region "Definitions"
    ''' <summary>
    ''' States of the save loop in btn_eeprom_save_Click. DONE ends the loop.
    ''' </summary>
    Private Enum saveState
        VALIDATE_SCRATCHPAD
        WRITE_ENABLE_SET
        GET_ENTRY
        WRITE_ENTRY
        END_SECTION
        SAVE_TO_EEPROM
        WRITE_ENABLE_CLEAR
        DONE
    End Enum
#End Region

    Private Sub btn_eeprom_load_Click(sender As Object, e As RoutedEventArgs) Handles btn_eeprom_load.Click
        ' Writes 1 to the EEPROM load bitfield; Hex(1) gives the string "1".
        DevCommWrapper.SetBitfield(apiBase.eeprom.nv_load.UniqueName, Hex(1))
    End Sub

    Private Sub btn_eeprom_save_Click(sender As Object, e As RoutedEventArgs) Handles btn_eeprom_save.Click
        ' Refreshes the list from vScratch. The save itself reads vScratch directly.
        read_scratchpad() 'check what's in the scratchpad...

        Dim state As saveState = saveState.VALIDATE_SCRATCHPAD
        Dim fail As Long = 0

        ' vaddr indexes vScratch entries, and daddr is the next slot in the current device
        ' sequence block.
        Dim vaddr As UInt32 = 0
        Dim daddr As UInt32 = 0

        Dim ventry As Array
        Dim entry_length As UInt32
        Dim paused As Boolean = False
        While state <> saveState.DONE
            Select Case state

                Case saveState.VALIDATE_SCRATCHPAD
                    state = saveState.WRITE_ENABLE_SET

                Case saveState.WRITE_ENABLE_SET
                    DevCommWrapper.SetBitfield(apiBase.eeprom.nv_write_enable.UniqueName, Hex(1))
                    ' An empty scratchpad goes straight to a save and then to clearing write
                    ' enable.
                    If vaddr < vScratch.Length() Then
                        state = saveState.GET_ENTRY
                    Else
                        state = saveState.SAVE_TO_EEPROM
                    End If
                Case saveState.GET_ENTRY

                    ventry = vScratch.EntryGet(vaddr)
                    entry_length = ventry.Length
                    ' The comparison is strict, so at least one slot always remains for the &HFE
                    ' block terminator. With 15 slots and 3-byte entries, entries start at 0, 3, 6
                    ' and 9; at daddr 12 the check 3 < 3 fails, so &HFE goes into slot 12 and the
                    ' same entry is retried in the next block.
                    If entry_length < (deviceScratchSize - daddr) Then 'Enough space in for this entry?
                        state = saveState.WRITE_ENTRY
                    Else
                        state = saveState.END_SECTION
                    End If

                Case saveState.WRITE_ENTRY
                    For index As UInt32 = 0 To entry_length - 1

                        ' Each byte goes to the bitfield named after its slot number, as a hex
                        ' string.
                        DevCommWrapper.SetBitfield("eeprom_eeprom_sequence_" + daddr.ToString(), Hex(ventry(index)))
                        daddr += 1
                    Next
                    vaddr += 1
                    'handle any possible messagebox commands, i.e. 0xFE (shown once this block is saved)
                    If (ventry(0) = &HFE) Then
                        paused = True
                        ' A user pause opcode ends the block early. Once this block is saved, the
                        ' user is prompted before the next block starts at slot 0.
                        daddr = 0 'pause end-of-block, return to start of new block 
                        state = saveState.SAVE_TO_EEPROM
                    ElseIf vaddr < vScratch.Length Then
                        state = saveState.GET_ENTRY
                    Else
                        state = saveState.SAVE_TO_EEPROM
                    End If

                Case saveState.END_SECTION
                    ' Terminates a full block with &HFE. vaddr is not advanced, so the entry that
                    ' did not fit is written first in the next block.
                    DevCommWrapper.SetBitfield("eeprom_eeprom_sequence_" + daddr.ToString(), Hex(&HFE))
                    daddr += 1
                    state = saveState.SAVE_TO_EEPROM

                Case saveState.SAVE_TO_EEPROM
                    ' Triggers an EEPROM save for the current block. The pause prompt, if one is
                    ' pending, is shown only after the save.
                    DevCommWrapper.SetBitfield(apiBase.eeprom.nv_save.UniqueName, Hex(1))
                    If paused Then
                        System.Windows.MessageBox.Show("Make desired device register changes before continuing. Press OK to Continue.", "EEPROM Save Paused...", MessageBoxButton.OK)
                        paused = False
                    End If
                    daddr = 0 'pause end-of-block, return to start of new block 
                    If vaddr < vScratch.Length() Then 'More entries in scratchpad
                        state = saveState.GET_ENTRY
                    Else
                        state = saveState.WRITE_ENABLE_CLEAR
                    End If

                Case saveState.WRITE_ENABLE_CLEAR
                    ' Write enable is cleared once, after the last block is saved.
                    DevCommWrapper.SetBitfield(apiBase.eeprom.nv_write_enable.UniqueName, Hex(0))
                    state = saveState.DONE

                Case Else
                    ' An unknown state stops the loop and records -2, which breaks into an
                    ' attached debugger below.
                    fail = -2
                    state = saveState.DONE

            End Select

        End While

        If (fail) Then
            Debugger.Break()
        End If

    End Sub
End Class
