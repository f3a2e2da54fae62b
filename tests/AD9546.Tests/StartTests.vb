Imports System.Reflection
Imports System.Reflection.Emit
Imports Xunit

''' <summary>
''' 001 start: the AD9546 device model built from the shipped memory map. DevCommWrapper's shared
''' constructor (and with it every BitFieldContainer, which asks it for the ClockViewModel) needs the
''' component manager, whose CommandController starts a WPF DispatcherTimer: that cannot run here.
''' So the AD9546ClockViewModel the component manager builds is made directly, and the names
''' Container's tree would look up are read from the constructors the tree runs.
''' </summary>
Public Class StartTests

    Private Shared ReadOnly Ops As Dictionary(Of Short, OpCode) = GetType(OpCodes).GetFields().
        Select(Function(f) CType(f.GetValue(Nothing), OpCode)).ToDictionary(Function(o) o.Value)

    ''' <summary>
    ''' The UniqueName of each BitFieldContainer that the constructor of container type t makes
    ''' (and of its sub-containers), given t's own UniqueName: each is built from literal names,
    ''' New X("name", "Json"[, "index"], Me).
    ''' </summary>
    Private Shared Sub Walk(t As Type, path As String, names As List(Of String))
        Dim ctor = t.GetConstructors()(0)
        Dim il = ctor.GetMethodBody().GetILAsByteArray()
        Dim strs As New List(Of String)
        Dim i = 0
        While i < il.Length
            Dim op = If(il(i) = &HFE, Ops(CShort((&HFE00 Or il(i + 1)) - &H10000)), Ops(il(i)))
            i += op.Size
            Dim token = If(i + 4 <= il.Length, BitConverter.ToInt32(il, i), 0)
            If op = OpCodes.Ldstr Then
                strs.Add(t.Module.ResolveString(token))
            ElseIf op = OpCodes.Newobj Then
                Dim made = t.Module.ResolveMethod(token).DeclaringType
                Dim n = strs.Count
                If made Is GetType(AD9546.BitFieldContainer) Then
                    names.Add(If(path = "", strs(n - 2), (path & "_" & strs(n - 2)).ToLower()))
                ElseIf made.IsSubclassOf(GetType(AD9546.hierarchyContainer)) Then
                    Dim own = strs(n - 3) & If(strs(n - 1) = "", "", "_" & strs(n - 1))
                    Walk(made, If(path = "", own, path & "_" & own), names)
                End If
            End If
            Select Case op.OperandType
                Case OperandType.InlineNone
                Case OperandType.ShortInlineBrTarget, OperandType.ShortInlineI, OperandType.ShortInlineVar : i += 1
                Case OperandType.InlineVar : i += 2
                Case OperandType.InlineI8, OperandType.InlineR : i += 8
                Case OperandType.InlineSwitch : i += 4 + 4 * token
                Case Else : i += 4
            End Select
        End While
    End Sub

    ''' <summary>
    ''' Every BitFieldContainer of Container's tree finds its bit field (BitFieldContainer.SyncBitField
    ''' logs "Missing bitfield" otherwise), and the registers the code addresses exist.
    ''' </summary>
    <Fact>
    Public Sub DeviceModelHoldsEveryFieldTheTreeNames()
        ' The status registers DevCommWrapper hands over: 0x3001-0x300A, 0x301F-0x3023, 0x3100-0x310C, 0x3200-0x320C.
        Dim status = Enumerable.Range(&H3001, 10).Concat(Enumerable.Range(&H301F, 5)).Concat(Enumerable.Range(&H3100, 13)).Concat(Enumerable.Range(&H3200, 13)).ToArray()
        Dim vm As New AD9546.Components.AD9546ClockViewModel(status, "serial_port_io_update_reg")
        Dim names As New List(Of String)
        Walk(GetType(AD9546.Container), "", names)
        Assert.Contains("channel_1_profile_5_buildout_n", names)
        Dim missing = names.Where(Function(n) Not vm.MemoryMap.BitFieldMap.MapItems.Any(Function(bf) bf.Name = n)).ToList()
        Assert.Empty(missing)
        ' The SPI configuration, key and MPIN (watched and target) registers, and the status registers.
        For Each address In status.Concat({0, &H3FFF}).Concat(Enumerable.Range(&H102, 7)).Concat(Enumerable.Range(&H182, 7))
            vm.GetRegister(address)
        Next
    End Sub

    ''' <summary>
    ''' ChipManager builds an AuxNcoTagManager for each aux NCO at start: it reads the tag ratio's limits
    ''' and display offset from the shipped map. The register holds the ratio less 1, and ratio 1 (the
    ''' minimum) means the tag is off.
    ''' </summary>
    <Fact>
    Public Sub AuxNcoTagRatioIsReadFromTheMapLessItsDisplayOffset()
        Dim vm As New AD9546.Components.AD9546ClockViewModel({&H3001}, "serial_port_io_update_reg")
        Dim field = vm.GetBitField("aux_nco_0_tag_ratio")
        Dim top = Blank(Of AD9546.Container)()
        SetField(top, GetType(AD9546.hierarchyContainer), "_isTop", True)
        Dim nco = Blank(Of AD9546.aux_ncoContainer)()
        nco.tag_ratio = Blank(Of AD9546.BitFieldContainer)()
        For Each f In New (String, Object)() {("_clkVm", vm), ("_bitfield", field), ("_exists", True), ("_apiname", "aux_nco_0_tag_ratio"), ("_parent", top)}
            SetField(nco.tag_ratio, GetType(AD9546.BitFieldContainer), f.Item1, f.Item2)
        Next
        Dim tag As New AD9546.AuxNcoTagManager(nco)

        tag.SyncValues()
        Assert.Equal(1UI, tag.Ratio)
        Assert.False(tag.Enabled)
        tag.CarrierFreq = 1000
        field.Data = New DortaTor.Common.BitVector(16, 3)
        tag.SyncValues()
        Assert.Equal(4UI, tag.Ratio)
        Assert.True(tag.Enabled)
        Assert.Equal(250.0, tag.Freq)

        ' 1000 / 0.001 is clamped to the largest ratio the 16-bit field holds, 65536, stored as FFFF.
        tag.UserFreq = 0.001
        Assert.Equal(65536UI, tag.Ratio)
        Assert.Equal(&HFFFF, CInt(field.Data))
    End Sub
End Class
