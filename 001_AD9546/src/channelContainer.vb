' Builds one channel node of a register hierarchy. The constructor creates four bit fields, four
' named sub-levels and an array of six profile sub-levels. It registers each one in the inherited
' _BitFields, _Levels or _Arrays collection under its JSON name, with this instance as parent. The
' public fields give typed access to the same children, and profile(index) reads from the array.
Imports DortaTor.Common

Public Class channelContainer
    Inherits hierarchyContainer

    Public calibrate_reg As BitFieldContainer
    Public pd_reg As BitFieldContainer
    Public ref_fault_step_detect_en As BitFieldContainer
    Public pll0_locked As BitFieldContainer
    Public dpll As channel_dpllContainer
    Public apll As channel_apllContainer
    Public distribution As channel_distributionContainer
    Public status As channel_statusContainer
    Public _profile() As channel_profileContainer


    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)
        calibrate_reg = New BitFieldContainer("calibrate_reg", "CalibrateReg", Me)
        _BitFields.Add(calibrate_reg.JsonName, calibrate_reg)
        pd_reg = New BitFieldContainer("pd_reg", "PdReg", Me)
        _BitFields.Add(pd_reg.JsonName, pd_reg)
        ref_fault_step_detect_en = New BitFieldContainer("ref_fault_step_detect_en", "RefFaultStepDetectEn", Me)
        _BitFields.Add(ref_fault_step_detect_en.JsonName, ref_fault_step_detect_en)
        ' The field is called pll0_locked but is registered as locked with JSON name Locked, so a
        ' lookup by JSON name must use Locked.
        pll0_locked = New BitFieldContainer("locked", "Locked", Me)
        _BitFields.Add(pll0_locked.JsonName, pll0_locked)
        dpll = New channel_dpllContainer("dpll", "Dpll", "", Me)
        _Levels.Add(dpll.JsonName, dpll)
        apll = New channel_apllContainer("apll", "Apll", "", Me)
        _Levels.Add(apll.JsonName, apll)
        distribution = New channel_distributionContainer("distribution", "Distribution", "", Me)
        _Levels.Add(distribution.JsonName, distribution)
        status = New channel_statusContainer("status", "Status", "", Me)
        _Levels.Add(status.JsonName, status)
        ' All six profiles share the name profile and the JSON name Profile and differ only by
        ' their index strings 0 to 5. The array as a whole is registered once under Profile.
        _profile = {New channel_profileContainer("profile", "Profile", "0", Me), New channel_profileContainer("profile", "Profile", "1", Me), New channel_profileContainer("profile", "Profile", "2", Me), New channel_profileContainer("profile", "Profile", "3", Me), New channel_profileContainer("profile", "Profile", "4", Me), New channel_profileContainer("profile", "Profile", "5", Me)}
        _Arrays.Add("Profile", _profile)
        ' Runs only after every child above has been registered.
        SyncExists()
    End Sub
    Function profile(index As UInt16) As channel_profileContainer
        ' Indexes the array directly: 0 to 5 return a profile, and 6 or more raises
        ' IndexOutOfRangeException. Because the parameter is UInt16, a negative index cannot be
        ' passed.
        Return _profile(index)
    End Function
End Class
