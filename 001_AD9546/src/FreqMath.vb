' Holds divider, reference and output frequency ranges and values as module-level state, plus a
' routine that prompts for an output frequency in MHz. The prompt repeats until the entry lies
' strictly between FOUTLO and FOUTHI. The accepted text stays in a local variable.
Option Strict Off
Option Explicit On
Module FreqMath

    Private VCOfreq As Double
    Private Fout As Double 'desired ouput (printed on PCB)
    Private Const FOUTLO = 0
    Private Const FOUTHI = 3000

    Private Mdivider As Integer
    Private Const Mlo = 1
    Private Const Mhi = 6

    Private Radivider As Integer
    Private Rbdivider As Integer
    Private Const Rlo = 1
    Private Const Rhi = 32

    Private Pdivider As Integer
    Private Const Plo = 1
    Private Const Phi = 6

    Private Bdivider As Integer
    Private Const Blo = 1
    Private Const Bhi = 32

    Private REFA, REFB As Single
    Private Const REFLO = 0
    Private Const REFHI = 300

    Private Sub cmdCalcDividers_Click()
    End Sub
    Private Sub LaunchWizardButtonClick()
        Dim msg As String
        Dim title As String
        Dim defaultVal As String
        Dim foutText As String

        Do

            msg = "Enter desired ouput frequency in MHz " & CStr(FOUTLO) & "< Fout < " & CStr(FOUTHI)
            title = "Output Frequency"
            defaultVal = "1474.56"
            ' Val reads only a leading number, so text or a cancelled box gives 0, which fails the
            ' strict lower bound and prompts again.
            foutText = InputBox(msg, title, defaultVal, 100, 100)

        Loop Until FOUTLO < Val(foutText) And Val(foutText) < FOUTHI

    End Sub

End Module
