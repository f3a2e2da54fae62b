' Moves a device setup between disk and the application. ParseSTPFile reads a tagged text file
' into an STPStructure, into My.Settings and into the reference and system clock frequencies held
' by MainWindow.mw.chipMgmt. SaveSTPFile writes those same stores back out in the block layout the
' parser expects. Blocks are opened and closed by lines holding both angle brackets, and they
' contain comma-separated register rows or semicolon-separated value rows that are read by
' position, so both methods must keep the same field order. LoadLimitsFile checks a JSON file for
' an entry named after the product and triggers an I/O update, and loadLimitsJson copies one JSON
' object's properties into a string dictionary.
Imports Newtonsoft

Public Class FileIO

    ''' <summary>
    ''' Reads a setup file line by line into the structure, My.Settings and the ref and sysclk managers' frequencies.
    ''' Returns False on any failure, without undoing changes already made.
    ''' </summary>
    Public Function ParseSTPFile(ByVal FilePath As String, ByRef ThisSTPStructure As STPStructure, ByRef ThisWizardInputStructure As WizardInputStructure) As Boolean

        ' Everything runs inside one Try, so an exception from reading the file, from a malformed
        ' register row or from any conversion not covered by a block's own Try ends the parse with
        ' False.
        Try
            ThisWizardInputStructure = New WizardInputStructure 'This deletes all imported parts first.


            ' The register list is reset to a single placeholder slot. Each register row grows the
            ' array by one and writes into the slot just before the new last one, so the
            ' placeholder always stays at the end until the ReDim after the loop cuts it off. With
            ' two rows the length goes 1, then 2 with the row at 0, then 3 with the row at 1, and
            ' is trimmed to 2. With no rows the trim leaves an empty array.
            ThisSTPStructure.RegisterMap.Registers = Nothing
            ThisSTPStructure.RegisterMap.Registers = New AD9546.StpRegister() {Nothing}

            Dim filecontents() As String 'String array to contain each of the lines in the file

            ' The whole file is loaded at once, and only CR LF pairs separate lines. A final line
            ' break yields a trailing empty element, which lies outside any block and is skipped.
            filecontents = Split(My.Computer.FileSystem.ReadAllText(FilePath), vbCrLf) 'Gets file contents and splits by end of line into string array
            Dim i As Long 'Loop counter

            ' headerFlag flips on every tag line, so tags must strictly alternate between opening
            ' and closing; the text of a closing tag is never looked at.
            Dim headerFlag As Boolean = False 'Flag showing if we are inside header block
            ' header_name starts unset, so any lines before the first tag match no Case and are
            ' ignored.
            Dim header_name As String 'Name of current header block


            'Go through each line and determine if it is a <header> line. If it is, the header name is stored;
            'otherwise the line is processed according to the current header block.
            Dim header_name_temp As String
            Dim toks() As String = Nothing
            For i = LBound(filecontents) To UBound(filecontents)
                ' A line counts as a tag when it holds both '<' and '>' anywhere, so a data line
                ' containing both characters would also toggle the flag and shift how every later
                ' block is read.
                If InStr(filecontents(i), "<") > 0 And InStr(filecontents(i), ">") > 0 Then
                    headerFlag = Not headerFlag
                    If headerFlag = True Then
                        ' Only the brackets are removed and nothing is trimmed, so "<registers>"
                        ' yields "registers", while surrounding spaces would become part of the
                        ' name and stop it matching a Case. Names match regardless of case because
                        ' of the UCase in the Select below.
                        header_name_temp = Replace(filecontents(i), "<", "")
                        header_name_temp = Replace(header_name_temp, ">", "")
                        header_name = header_name_temp
                    Else
                        ' After a closing tag the name is empty, so lines between blocks match no
                        ' Case.
                        header_name = ""

                    End If
                Else

                    ' Blocks with unknown names, such as the detailed setup block SaveSTPFile may
                    ' write, fall through every Case and their lines are skipped.
                    Select Case UCase(header_name)
                        Case "HEADER"
                            ' Keys are found by substring search on the upper-cased line and are
                            ' tested in this order, so the first keyword present wins. The value
                            ' is everything after the first '=', trimmed; with no '=' InStr gives
                            ' 0 and Mid starts at 1, keeping the whole line. If the marker string
                            ' occurs, only the trimmed text before it is kept, so "product = X
                            ' ###123987 rest" gives "X".
                            If InStr(UCase(filecontents(i)), "PRODUCT") > 0 Then
                                header_name_temp = Trim(Mid(filecontents(i), InStr(filecontents(i), "=") + 1))
                                If InStr(header_name_temp, "###123987") > 0 Then
                                    ThisSTPStructure.Header.Product = Trim(Mid(header_name_temp, 1, InStr(header_name_temp, "###123987") - 1))
                                Else
                                    ThisSTPStructure.Header.Product = header_name_temp
                                End If

                            ElseIf InStr(UCase(filecontents(i)), "FILEVERSION") > 0 Then
                                header_name_temp = Trim(Mid(filecontents(i), InStr(filecontents(i), "=") + 1))
                                If InStr(header_name_temp, "###123987") > 0 Then
                                    ThisSTPStructure.Header.FileVersion = Trim(Mid(header_name_temp, 1, InStr(header_name_temp, "###123987") - 1))
                                Else
                                    ThisSTPStructure.Header.FileVersion = header_name_temp
                                End If

                            ElseIf InStr(UCase(filecontents(i)), "DECIMALSEPARATOR") > 0 Then
                                header_name_temp = Trim(Mid(filecontents(i), InStr(filecontents(i), "=") + 1))
                                If InStr(header_name_temp, "###123987") > 0 Then
                                    ThisSTPStructure.Header.DecimalSeparator = Trim(Mid(header_name_temp, 1, InStr(header_name_temp, "###123987") - 1))
                                Else
                                    ThisSTPStructure.Header.DecimalSeparator = header_name_temp
                                End If

                            ElseIf InStr(UCase(filecontents(i)), "AUTHORINGSOFTWARE") > 0 Then
                                header_name_temp = Trim(Mid(filecontents(i), InStr(filecontents(i), "=") + 1))
                                If InStr(header_name_temp, "###123987") > 0 Then
                                    ThisSTPStructure.Header.AuthoringSoftware = Trim(Mid(header_name_temp, 1, InStr(header_name_temp, "###123987") - 1))
                                Else
                                    ThisSTPStructure.Header.AuthoringSoftware = header_name_temp
                                End If

                            ElseIf InStr(UCase(filecontents(i)), "SOFTWAREVERSION") > 0 Then
                                header_name_temp = Trim(Mid(filecontents(i), InStr(filecontents(i), "=") + 1))
                                If InStr(header_name_temp, "###123987") > 0 Then
                                    ThisSTPStructure.Header.SoftwareVersion = Trim(Mid(header_name_temp, 1, InStr(header_name_temp, "###123987") - 1))
                                Else
                                    ThisSTPStructure.Header.SoftwareVersion = header_name_temp
                                End If
                            End If
                        Case "FILEDESCRIPTION"
                            ' Each line of the block overwrites FileDescription, so only the last
                            ' line survives. The text is kept untrimmed unless the marker cuts it.
                            header_name_temp = filecontents(i)
                            If InStr(header_name_temp, "###123987") > 0 Then
                                ThisSTPStructure.FileDescription = Trim(Mid(header_name_temp, 1, InStr(header_name_temp, "###123987") - 1))
                            Else
                                ThisSTPStructure.FileDescription = header_name_temp
                            End If
                        Case "REGISTERS"
                            Dim rowIndex As Integer
                            With ThisSTPStructure.RegisterMap
                                ' The column heading row written by SaveSTPFile contains
                                ' "Register" and is skipped here; so is any row containing that
                                ' word in any case.
                                If Not InStr(UCase(filecontents(i)), "REGISTER") > 0 Then
                                    ' The array grows before the row is split, so a row that then
                                    ' fails leaves one extra slot, but that failure already ends
                                    ' the parse with False.
                                    ReDim Preserve .Registers(UBound(.Registers) + 1)
                                    ' A row needs at least three comma-separated fields, or
                                    ' indexing toks throws and the whole parse returns False; this
                                    ' includes a blank line inside the block. For example,
                                    ' "0x0010,<tab><tab>0x2A,<tab><tab>42" gives number "0010",
                                    ' hex value "2A" and decimal text "42". Only the number is
                                    ' trimmed of spaces; the value fields lose only their tabs and
                                    ' a lower-case 0x prefix.
                                    toks = Split(filecontents(i), ",")
                                    rowIndex = UBound(.Registers) - 1
                                    .Registers(rowIndex).RegisterNumberHex = Trim(Replace(toks(0), "0x", ""))
                                    .Registers(rowIndex).ValueHex = Replace(Replace(toks(1), "0x", ""), vbTab, "")

                                    .Registers(rowIndex).ValueDec = Replace(toks(2), vbTab, "")

                                End If
                            End With
                        Case "NCOFREQS"
                            ' The flag changes only how later frequency lines are read, so an
                            ' <ncofreqs> block must come before <frequencies> to have any effect;
                            ' the lines inside this block are ignored. The flag is never cleared
                            ' in this method, so a value already set on entry also counts.
                            ThisSTPStructure.legacy = True
                        Case "FREQUENCIES"
                            Dim values() As String
                            Try

                                values = Split(UCase(filecontents(i)), ";")

                                If ThisSTPStructure.legacy = True Then
                                    ' In the legacy layout, field 0 is the system clock and fields
                                    ' 1 to 4 are references A to D. A value of "-1" leaves that
                                    ' reference and its setting unchanged. The settings keep the
                                    ' unscaled text, while UserFreq gets the value multiplied by
                                    ' Hz_to_MHz.
                                    If values(1) <> "-1" Then
                                        MainWindow.mw.chipMgmt.InputSources.Refs(0).UserFreq = Convert.ToDouble(values(1)) * Hz_to_MHz
                                        My.Settings.RefA = values(1)

                                    End If

                                    If values(2) <> "-1" Then
                                        MainWindow.mw.chipMgmt.InputSources.Refs(1).UserFreq = Convert.ToDouble(values(2)) * Hz_to_MHz
                                        My.Settings.RefB = values(2)

                                    End If

                                    If values(3) <> "-1" Then
                                        MainWindow.mw.chipMgmt.InputSources.Refs(2).UserFreq = Convert.ToDouble(values(3)) * Hz_to_MHz
                                        My.Settings.RefC = values(3)

                                    End If

                                    If values(4) <> "-1" Then
                                        MainWindow.mw.chipMgmt.InputSources.Refs(3).UserFreq = Convert.ToDouble(values(4)) * Hz_to_MHz
                                        My.Settings.RefD = values(4)

                                    End If

                                    MainWindow.mw.chipMgmt.SystemClock.UserFreq = Convert.ToDouble(values(0)) * Hz_to_MHz
                                    ' Unlike the reference settings, sysclk is stored after
                                    ' scaling, as the text of the scaled number.
                                    My.Settings.sysclk = Convert.ToString(Convert.ToDouble(values(0)) * Hz_to_MHz)

                                    ' Each output setting takes the first of its two fields that
                                    ' is not "-1", and it is left untouched when both are "-1".
                                    ' For example, with field 5 = "-1" and field 6 = "50000",
                                    ' Out0a becomes "50000".
                                    If values(5) <> "-1" Then
                                        My.Settings.Out0a = values(5)
                                    ElseIf values(6) <> "-1" Then
                                        My.Settings.Out0a = values(6)
                                    End If

                                    If values(7) <> "-1" Then
                                        My.Settings.Out1a = values(7)
                                    ElseIf values(8) <> "-1" Then
                                        My.Settings.Out1a = values(8)
                                    End If


                                Else
                                    ' The current layout holds references A to D in fields 0 to 3
                                    ' and the system clock in field 4, which is the order
                                    ' SaveSTPFile writes. No settings are changed on this path.
                                    MainWindow.mw.chipMgmt.InputSources.Refs(0).UserFreq = Convert.ToDouble(values(0)) * Hz_to_MHz
                                    MainWindow.mw.chipMgmt.InputSources.Refs(1).UserFreq = Convert.ToDouble(values(1)) * Hz_to_MHz
                                    MainWindow.mw.chipMgmt.InputSources.Refs(2).UserFreq = Convert.ToDouble(values(2)) * Hz_to_MHz
                                    MainWindow.mw.chipMgmt.InputSources.Refs(3).UserFreq = Convert.ToDouble(values(3)) * Hz_to_MHz
                                    MainWindow.mw.chipMgmt.SystemClock.UserFreq = Convert.ToDouble(values(4)) * Hz_to_MHz
                                End If


                            Catch ex As Exception
                                Return False
                            End Try
                        Case "FTWFREQ"
                            Dim values() As String
                            Try
                                ' Seven fields are stored as text, in the order SaveSTPFile writes
                                ' <ftwfreq>. The whole line is upper-cased before splitting, so
                                ' any letters in the stored text come back in upper case.
                                values = Split(UCase(filecontents(i)), ";")
                                My.Settings.RefA = values(0)
                                My.Settings.RefB = values(1)
                                My.Settings.RefC = values(2)
                                My.Settings.RefD = values(3)
                                My.Settings.Out0a = values(4)
                                My.Settings.Out1a = values(5)
                                My.Settings.sysclk = values(6)
                            Catch ex As Exception
                                Return False
                            End Try
                        Case "FTWFECREF"
                            Dim values() As String
                            Try
                                values = Split(UCase(filecontents(i)), ";")
                                ' Numerator and denominator alternate for each reference, matching
                                ' the <ftwfecref> order written by SaveSTPFile.
                                My.Settings.numRa = values(0)
                                My.Settings.denRa = values(1)
                                My.Settings.numRb = values(2)
                                My.Settings.denRb = values(3)
                                My.Settings.numRc = values(4)
                                My.Settings.denRc = values(5)
                                My.Settings.numRd = values(6)
                                My.Settings.denRd = values(7)
                            Catch ex As Exception
                                Return False
                            End Try
                        Case "FTWFECOUT"
                            Dim values() As String
                            Try
                                values = Split(UCase(filecontents(i)), ";")
                                ' The order is output 0a, 0b, 1a, 1b, each as numerator then
                                ' denominator, matching <ftwfecout>.
                                My.Settings.num0a = values(0)
                                My.Settings.den0a = values(1)
                                My.Settings.num0b = values(2)
                                My.Settings.den0b = values(3)
                                My.Settings.num1a = values(4)
                                My.Settings.den1a = values(5)
                                My.Settings.num1b = values(6)
                                My.Settings.den1b = values(7)
                            Catch ex As Exception
                                Return False
                            End Try
                        Case "FTWENREF"
                            Dim values() As String
                            Try
                                values = Split(UCase(filecontents(i)), ";")
                                ' Eight per-reference enable flags are followed by xtal in field
                                ' 8. A line with fewer than nine fields throws and returns False,
                                ' but the settings already assigned from that line stay changed.
                                My.Settings.enRa0 = values(0)
                                My.Settings.enRa1 = values(1)
                                My.Settings.enRb0 = values(2)
                                My.Settings.enRb1 = values(3)
                                My.Settings.enRc0 = values(4)
                                My.Settings.enRc1 = values(5)
                                My.Settings.enRd0 = values(6)
                                My.Settings.enRd1 = values(7)
                                My.Settings.xtal = values(8)
                            Catch ex As Exception
                                Return False
                            End Try
                        Case "FTWLBWREF"
                            Dim values() As String
                            Try
                                values = Split(UCase(filecontents(i)), ";")
                                ' The text must use the decimal separator of the current culture,
                                ' which is the one that ToString used when saving under the same
                                ' culture.
                                My.Settings.lbwa = Convert.ToDouble(values(0))
                                My.Settings.lbwb = Convert.ToDouble(values(1))
                                My.Settings.lbwc = Convert.ToDouble(values(2))
                                My.Settings.lbwd = Convert.ToDouble(values(3))
                            Catch ex As Exception
                                Return False
                            End Try
                        Case "FTWSELREF"
                            Dim values() As String
                            Try
                                values = Split(UCase(filecontents(i)), ";")
                                ' Convert.ToInt16 throws on text that is not a whole number within
                                ' Int16 range, and the method then returns False.
                                My.Settings._selra = Convert.ToInt16(values(0))
                                My.Settings._selrb = Convert.ToInt16(values(1))
                                My.Settings._selrc = Convert.ToInt16(values(2))
                                My.Settings._selrd = Convert.ToInt16(values(3))
                            Catch ex As Exception
                                Return False
                            End Try
                        Case "REF NUM"
                            Dim values() As String
                            Try
                                values = Split(UCase(filecontents(i)), ";")
                                ' Each reference's value is the product of three consecutive
                                ' fields, kept as Decimal text, so "2;3;5" for reference A gives
                                ' numRa "30". Twelve fields are needed, and a Decimal overflow
                                ' also throws and returns False. SaveSTPFile writes no block of
                                ' this name; it saves these settings through <ftwfecref>.
                                My.Settings.numRa = Convert.ToString(Convert.ToDecimal(values(0)) * Convert.ToDecimal(values(1)) * Convert.ToDecimal(values(2)))
                                My.Settings.numRb = Convert.ToString(Convert.ToDecimal(values(3)) * Convert.ToDecimal(values(4)) * Convert.ToDecimal(values(5)))
                                My.Settings.numRc = Convert.ToString(Convert.ToDecimal(values(6)) * Convert.ToDecimal(values(7)) * Convert.ToDecimal(values(8)))
                                My.Settings.numRd = Convert.ToString(Convert.ToDecimal(values(9)) * Convert.ToDecimal(values(10)) * Convert.ToDecimal(values(11)))
                            Catch ex As Exception
                                Return False
                            End Try
                        Case "REF DENOM"
                            Dim values() As String
                            Try
                                values = Split(UCase(filecontents(i)), ";")
                                ' Uses the same three-field product rule as REF NUM, here filling
                                ' the reference denominators.
                                My.Settings.denRa = Convert.ToString(Convert.ToDecimal(values(0)) * Convert.ToDecimal(values(1)) * Convert.ToDecimal(values(2)))
                                My.Settings.denRb = Convert.ToString(Convert.ToDecimal(values(3)) * Convert.ToDecimal(values(4)) * Convert.ToDecimal(values(5)))
                                My.Settings.denRc = Convert.ToString(Convert.ToDecimal(values(6)) * Convert.ToDecimal(values(7)) * Convert.ToDecimal(values(8)))
                                My.Settings.denRd = Convert.ToString(Convert.ToDecimal(values(9)) * Convert.ToDecimal(values(10)) * Convert.ToDecimal(values(11)))
                            Catch ex As Exception
                                Return False
                            End Try
                        Case "OUT NUM"
                            Dim values() As String
                            Try
                                values = Split(UCase(filecontents(i)), ";")
                                ' Only outputs 0a and 1a come from the file, each as the product
                                ' of three fields; the b numerators are always set to "1".
                                My.Settings.num0a = Convert.ToString(Convert.ToDecimal(values(0)) * Convert.ToDecimal(values(1)) * Convert.ToDecimal(values(2)))
                                My.Settings.num1a = Convert.ToString(Convert.ToDecimal(values(3)) * Convert.ToDecimal(values(4)) * Convert.ToDecimal(values(5)))
                                My.Settings.num0b = "1"
                                My.Settings.num1b = "1"
                            Catch ex As Exception
                                Return False
                            End Try
                        Case "OUT DENOM"
                            Dim values() As String
                            Try
                                values = Split(UCase(filecontents(i)), ";")
                                ' Works like OUT NUM for the denominators, with the b denominators
                                ' always set to "1".
                                My.Settings.den0a = Convert.ToString(Convert.ToDecimal(values(0)) * Convert.ToDecimal(values(1)) * Convert.ToDecimal(values(2)))
                                My.Settings.den1a = Convert.ToString(Convert.ToDecimal(values(3)) * Convert.ToDecimal(values(4)) * Convert.ToDecimal(values(5)))
                                My.Settings.den0b = "1"
                                My.Settings.den1b = "1"
                            Catch ex As Exception
                                Return False
                            End Try
                        Case "SYSCLK TYPE"
                            Dim values() As String
                            Try
                                ' Splitting the upper-cased line on 'X' takes the text after a 0x
                                ' prefix, so "0x1" gives "1" and xtal becomes True; any non-zero
                                ' number also gives True. A line without an X throws and returns
                                ' False.
                                values = Split(UCase(filecontents(i)), "X")
                                My.Settings.xtal = Convert.ToBoolean(Convert.ToInt16(values(1)))

                            Catch ex As Exception
                                Return False
                            End Try
                        Case "PLL SELECT"
                            ' The text after 'X' is read as hexadecimal. This conversion sits
                            ' before the inner Try, so a bad value is caught by the outer handler,
                            ' which also returns False.
                            Dim enables As Double = Convert.ToUInt16(Split(UCase(filecontents(i)), "X")(1), 16)
                            Try
                                ' Bits 0 to 7 map in pairs to references A to D: the lower bit of
                                ' each pair sets the ...0 setting and the higher bit sets the ...1
                                ' setting. For example, "0x05" has bits 0 and 2 set, so enRa0 and
                                ' enRb0 become "True" and the other six become "False".
                                If (enables And &H1) = &H1 Then
                                    My.Settings.enRa0 = "True"
                                Else
                                    My.Settings.enRa0 = "False"
                                End If
                                If (enables And &H2) = &H2 Then
                                    My.Settings.enRa1 = "True"
                                Else
                                    My.Settings.enRa1 = "False"
                                End If
                                If (enables And &H4) = &H4 Then
                                    My.Settings.enRb0 = "True"
                                Else
                                    My.Settings.enRb0 = "False"
                                End If
                                If (enables And &H8) = &H8 Then
                                    My.Settings.enRb1 = "True"
                                Else
                                    My.Settings.enRb1 = "False"
                                End If
                                If (enables And &H10) = &H10 Then
                                    My.Settings.enRc0 = "True"
                                Else
                                    My.Settings.enRc0 = "False"
                                End If
                                If (enables And &H20) = &H20 Then
                                    My.Settings.enRc1 = "True"
                                Else
                                    My.Settings.enRc1 = "False"
                                End If
                                If (enables And &H40) = &H40 Then
                                    My.Settings.enRd0 = "True"
                                Else
                                    My.Settings.enRd0 = "False"
                                End If
                                If (enables And &H80) = &H80 Then
                                    My.Settings.enRd1 = "True"
                                Else
                                    My.Settings.enRd1 = "False"
                                End If

                            Catch ex As Exception
                                Return False
                            End Try
                    End Select
                End If
            Next

            With ThisSTPStructure.RegisterMap
                ' Drops the trailing placeholder slot that the row loop kept at the end.
                ReDim Preserve .Registers(UBound(.Registers) - 1)
            End With

            ' NCOFreqs is not filled by the parse above, so this uses the value the structure held
            ' on entry. WIZARD_OUTPUT_FREQUENCIES changes only when that value splits into exactly
            ' three ';' fields.
            Dim ncoFreqValues() As String = Split(ThisSTPStructure.NCOFreqs, ";")
            If ncoFreqValues IsNot Nothing Then
                If ncoFreqValues.Count = 3 Then
                    WIZARD_OUTPUT_FREQUENCIES = ncoFreqValues
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the whole file as one string and writes it only at the end, so a failure while
    ''' building the text returns False and leaves any existing file unchanged. The blocks and field
    ''' orders are the ones ParseSTPFile reads back, except for the optional detailed block, which
    ''' the parser skips.
    ''' </summary>
    Public Function SaveSTPFile(ByVal FilePath As String, ByRef ThisSTPStructure As STPStructure) As Boolean

        ' Starts as Nothing; VB string concatenation treats Nothing as empty text.
        Dim filecontents As String = Nothing

        Try
            ' Header Information
            filecontents &= "<header>" & vbCrLf
            ' Only product and softwareversion are written, so after a round trip the other header
            ' fields keep whatever the structure already held.
            filecontents &= "product = " & PRODUCT_NAME & vbCrLf
            filecontents &= "softwareversion = " & My.Application.Info.Version.ToString & vbCrLf
            filecontents &= "</header>" & vbCrLf

            ' The detailed block is written only when the menu option is checked, and it is for
            ' reading by people only, because its tag name matches no Case in ParseSTPFile. Its
            ' lines must never contain both '<' and '>', or the parser would take them as tags.
            If MainWindow.mw.mnuSaveAdvSetup.IsChecked = True Then
                filecontents &= vbCrLf & "<detailed setup information>" & vbCrLf

                filecontents &= "-- System Clock --" & vbCrLf
                filecontents &= "    Input Type: "
                If MainWindow.mw.sxtal = True Then
                    filecontents &= "Crystal Resonator" & vbCrLf
                Else
                    filecontents &= "External Oscillator" & vbCrLf
                End If
                filecontents &= "    J: "
                filecontents &= "------------------" & vbCrLf
                filecontents &= "-- Reference Inputs --" & vbCrLf
                filecontents &= " - Ref A -"
                filecontents &= " - Ref B -"
                filecontents &= " - Ref C -"
                filecontents &= " - Ref D -"
                filecontents &= "----------------------" & vbCrLf

                ' Channels 0 and 1 index per-channel arrays held on the main window.
                For channel As UShort = 0 To 1
                    filecontents &= "-- Channel " & channel.ToString & " --" & vbCrLf
                    filecontents &= " - Dpll -" & vbCrLf
                    filecontents &= "   Ref A" & vbCrLf
                    ' The third FormatNumber argument is IncludeLeadingDigit, so TriState.False
                    ' drops the zero before the point for values under one, while digit grouping
                    ' follows the default. Counts round to whole numbers, LBW to one decimal and
                    ' frequencies to six decimals, so 0.5 MHz prints as ".500000 MHz".
                    filecontents &= "    N " & channel.ToString & "a: " & FormatNumber(MainWindow.mw.dfba_i(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    Frac " & channel.ToString & "a: " & FormatNumber(MainWindow.mw.dfba_f(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    Mod " & channel.ToString & "a: " & FormatNumber(MainWindow.mw.dfba_m(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    LBW " & channel.ToString & "a: " & FormatNumber(MainWindow.mw.dbwa(channel), 1, TriState.False, , ) & vbCrLf
                    filecontents &= "   Ref B" & vbCrLf
                    filecontents &= "    N " & channel.ToString & "b: " & FormatNumber(MainWindow.mw.dfbb_i(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    Frac " & channel.ToString & "b: " & FormatNumber(MainWindow.mw.dfbb_f(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    Mod " & channel.ToString & "b: " & FormatNumber(MainWindow.mw.dfbb_m(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    LBW " & channel.ToString & "b: " & FormatNumber(MainWindow.mw.dbwb(channel), 1, TriState.False, , ) & vbCrLf
                    filecontents &= "   Ref C" & vbCrLf
                    filecontents &= "    N " & channel.ToString & "c: " & FormatNumber(MainWindow.mw.dfbc_i(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    Frac " & channel.ToString & "c: " & FormatNumber(MainWindow.mw.dfbc_f(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    Mod " & channel.ToString & "c: " & FormatNumber(MainWindow.mw.dfbc_m(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    LBW " & channel.ToString & "c: " & FormatNumber(MainWindow.mw.dbwc(channel), 1, TriState.False, , ) & vbCrLf
                    filecontents &= "   Ref D" & vbCrLf
                    filecontents &= "    N " & channel.ToString & "d: " & FormatNumber(MainWindow.mw.dfbd_i(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    Frac " & channel.ToString & "d: " & FormatNumber(MainWindow.mw.dfbd_f(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    Mod " & channel.ToString & "d: " & FormatNumber(MainWindow.mw.dfbd_m(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    LBW " & channel.ToString & "d: " & FormatNumber(MainWindow.mw.dbwd(channel), 1, TriState.False, , ) & vbCrLf
                    filecontents &= "   DCO" & vbCrLf
                    filecontents &= "    Int " & channel.ToString & ": " & FormatNumber(MainWindow.mw.sdm_i(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    FTW " & channel.ToString & ": " & FormatNumber(MainWindow.mw.sdm_f(channel), 0, TriState.False, , ) & vbCrLf

                    filecontents &= " - Apll -" & vbCrLf
                    filecontents &= "    Apfd " & channel.ToString & " Freq: " & FormatNumber(MainWindow.mw.fapfd(channel), 6, TriState.False, , ) & " MHz" & vbCrLf
                    filecontents &= "    M " & channel.ToString & ": " & FormatNumber(MainWindow.mw.m(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    VCO " & channel.ToString & " Freq: " & FormatNumber(MainWindow.mw.fvco(channel), 6, TriState.False, , ) & " MHz" & vbCrLf
                    filecontents &= "    P " & channel.ToString & ": " & FormatNumber(MainWindow.mw.p(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    Qa " & channel.ToString & ": " & FormatNumber(MainWindow.mw.qa(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    Out " & channel.ToString & "A Freq: " & FormatNumber(MainWindow.mw.fouta(channel), 6, TriState.False, , ) & " MHz" & vbCrLf
                    filecontents &= "    Qb " & channel.ToString & ": " & FormatNumber(MainWindow.mw.qb(channel), 0, TriState.False, , ) & vbCrLf
                    filecontents &= "    Out " & channel.ToString & "B Freq: " & FormatNumber(MainWindow.mw.foutb(channel), 6, TriState.False, , ) & " MHz" & vbCrLf
                    filecontents &= "---------------" & vbCrLf
                Next
                filecontents &= "</detailed setup information>" & vbCrLf
            End If

            With ThisSTPStructure
                filecontents &= vbCrLf
                filecontents &= "<registers>" & vbCrLf
                ' This heading contains "Register", which is how ParseSTPFile knows to skip it.
                filecontents &= "Register (Hex)," & vbTab & "Value (Hex)," & vbTab & "Value (Dec)" & vbCrLf

                Dim z As Long
                Dim str As String
                For z = LBound(.RegisterMap.Registers) To UBound(.RegisterMap.Registers)
                    ' Writing stops at the key register 3FFF unless its value is F9;
                    ' that row and all later rows are left out. The compare ignores case. A
                    ' register with no number string throws here, and the save returns False.
                    If .RegisterMap.Registers(z).RegisterNumberHex.ToUpper = "3FFF" And .RegisterMap.Registers(z).ValueHex.ToUpper <> "F9" Then
                        Exit For
                    End If
                    ' Rows use the layout the parser splits on commas: "0x" and the number, two
                    ' tabs, "0x" and the value, two tabs, then the decimal text. For example,
                    ' number "0010", value "2A" and decimal "42" become
                    ' "0x0010,<tab><tab>0x2A,<tab><tab>42".
                    str = "0x" & .RegisterMap.Registers(z).RegisterNumberHex & "," & vbTab & vbTab & "0x" & .RegisterMap.Registers(z).ValueHex & "," & vbTab & vbTab & .RegisterMap.Registers(z).ValueDec
                    filecontents &= str & vbCrLf
                Next

                filecontents &= "</registers>" & vbCrLf

                filecontents &= vbCrLf & "<frequencies>" & vbCrLf
                ' Writes Freq rather than the UserFreq the parser sets, scaled by MHz_to_Hz and
                ' formatted under the current culture. The order is references A to D, then the
                ' system clock. This method never writes an <ncofreqs> block, so the parser reads
                ' this line back in the same non-legacy order.
                filecontents &= Convert.ToString(MainWindow.mw.chipMgmt.InputSources.Refs(0).Freq * MHz_to_Hz) & ";" &
                                Convert.ToString(MainWindow.mw.chipMgmt.InputSources.Refs(1).Freq * MHz_to_Hz) & ";" &
                                Convert.ToString(MainWindow.mw.chipMgmt.InputSources.Refs(2).Freq * MHz_to_Hz) & ";" &
                                Convert.ToString(MainWindow.mw.chipMgmt.InputSources.Refs(3).Freq * MHz_to_Hz) & ";" &
                                Convert.ToString(MainWindow.mw.chipMgmt.SystemClock.Freq * MHz_to_Hz)
                filecontents &= vbCrLf & "</frequencies>" & vbCrLf

                filecontents &= vbCrLf & "<ftwfreq>" & vbCrLf
                ' The field order must stay in step with the FTWFREQ case in ParseSTPFile, which
                ' reads fields by position.
                filecontents &= My.Settings.RefA & ";" &
                                My.Settings.RefB & ";" &
                                My.Settings.RefC & ";" &
                                My.Settings.RefD & ";" &
                                My.Settings.Out0a & ";" &
                                My.Settings.Out1a & ";" &
                                My.Settings.sysclk
                filecontents &= vbCrLf & "</ftwfreq>" & vbCrLf

                filecontents &= vbCrLf & "<ftwfecref>" & vbCrLf
                filecontents &= My.Settings.numRa & ";" &
                                My.Settings.denRa & ";" &
                                My.Settings.numRb & ";" &
                                My.Settings.denRb & ";" &
                                My.Settings.numRc & ";" &
                                My.Settings.denRc & ";" &
                                My.Settings.numRd & ";" &
                                My.Settings.denRd
                filecontents &= vbCrLf & "</ftwfecref>" & vbCrLf

                filecontents &= vbCrLf & "<ftwfecout>" & vbCrLf
                filecontents &= My.Settings.num0a & ";" &
                                My.Settings.den0a & ";" &
                                My.Settings.num0b & ";" &
                                My.Settings.den0b & ";" &
                                My.Settings.num1a & ";" &
                                My.Settings.den1a & ";" &
                                My.Settings.num1b & ";" &
                                My.Settings.den1b
                filecontents &= vbCrLf & "</ftwfecout>" & vbCrLf

                filecontents &= vbCrLf & "<ftwenref>" & vbCrLf
                ' Nine fields are written: eight enables followed by xtal, read back by position
                ' in FTWENREF.
                filecontents &= My.Settings.enRa0 & ";" &
                                My.Settings.enRa1 & ";" &
                                My.Settings.enRb0 & ";" &
                                My.Settings.enRb1 & ";" &
                                My.Settings.enRc0 & ";" &
                                My.Settings.enRc1 & ";" &
                                My.Settings.enRd0 & ";" &
                                My.Settings.enRd1 & ";" &
                                My.Settings.xtal
                filecontents &= vbCrLf & "</ftwenref>" & vbCrLf

                filecontents &= vbCrLf & "<ftwlbwref>" & vbCrLf
                filecontents &= My.Settings.lbwa.ToString & ";" &
                                My.Settings.lbwb.ToString & ";" &
                                My.Settings.lbwc.ToString & ";" &
                                My.Settings.lbwd.ToString
                filecontents &= vbCrLf & "</ftwlbwref>" & vbCrLf

                filecontents &= vbCrLf & "<ftwselref>" & vbCrLf
                filecontents &= My.Settings._selra.ToString & ";" &
                                My.Settings._selrb.ToString & ";" &
                                My.Settings._selrc.ToString & ";" &
                                My.Settings._selrd.ToString
                filecontents &= vbCrLf & "</ftwselref>" & vbCrLf

            End With

            ' Passing False for append replaces any existing file.
            My.Computer.FileSystem.WriteAllText(FilePath, filecontents, False)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses the file as JSON and selects the token at the path given by the lower-cased product
    ''' name. If that token is found, DevCommWrapper.IoUpdate is called and True is returned;
    ''' otherwise the result is False. Nothing here is caught, so a missing file or invalid JSON
    ''' throws to the caller.
    ''' </summary>
    Public Function LoadLimitsFile(ByVal FilePath As String) As Boolean
        Dim token As Json.Linq.JObject = Json.Linq.JObject.Parse(My.Computer.FileSystem.ReadAllText(FilePath))

        ' The selected token is assigned to a JObject, so an entry that exists but is not a JSON
        ' object fails the conversion and throws.
        Dim temp As Json.Linq.JObject = token.SelectToken(PRODUCT_NAME.ToLower)

        If temp IsNot Nothing Then

            DevCommWrapper.IoUpdate()

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Copies each property of a JSON object into dict, mapping the key to the value converted to
    ''' text. dict must already exist, and Dictionary.Add throws if a key is already present, for
    ''' instance from an earlier call. Arrays and other token types only write a console message and
    ''' add nothing.
    ''' </summary>
    Public Sub loadLimitsJson(ByVal obj As Json.Linq.JToken, ByRef dict As Dictionary(Of String, String))
        If obj.Type = Json.Linq.JTokenType.Object Then
            Dim o As Json.Linq.JObject = obj
            For Each [property] In o
                dict.Add([property].Key, [property].Value)
            Next
        ElseIf obj.Type = Json.Linq.JTokenType.Array Then
            Console.WriteLine("PyWiz - Load Json: Unexpected JToken Array Type")
        Else
            Console.WriteLine("PyWiz - Load Json: Unexpected JToken.Type")
        End If

    End Sub

End Class
