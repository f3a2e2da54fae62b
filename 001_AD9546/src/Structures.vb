''' <summary>
''' Plain data records with public fields and no behaviour. StpRegister and StpBitfield keep
''' register and bitfield values as strings, which STPStructure groups with a Header, a RegisterMap
''' and a legacy flag. WizardInputStructure carries string inputs, while WizardOutputStructure
''' returns bitfields and frequencies as arrays. The Freq structures nest Double values by block,
''' and FreqLim pairs two FreqChip values. Since these are value types, assignment copies the scalar
''' fields, but array fields still point to the same array after a copy.
''' </summary>
Public Structure StpRegister
    Public RegisterNumberHex As String
    Public ValueHex As String
    Public ValueDec As String
End Structure

Public Structure StpBitfield
    Public BitfieldName As String
    Public ValueHex As String
End Structure

Public Structure STPStructure
    Public Header As Header
    Public FileDescription As String
    Public RegisterMap As RegisterMap
    Public NCOFreqs As String
    Public legacy As Boolean
End Structure

Public Structure Header
    Public Product As String
    Public FileVersion As String
    Public DecimalSeparator As String
    Public AuthoringSoftware As String
    Public SoftwareVersion As String
End Structure

Public Structure WizardInputStructure
    Public Frequencies As String
    Public RefNum As String
    Public RefDenom As String
    Public OutNum As String
    Public OutDenom As String
    Public SysClkType As String
    Public Disabled As String
    Public PLLSelect As String

End Structure

Public Structure WizardOutputStructure
    Public Bitfields As StpBitfield()
    Public Frequencies As String()
End Structure

'clock sync
Public Structure FreqChip
    Public sysclk As FreqSysclk
    Public inputs As FreqInput
    Public dpll As FreqDpll
    Public apll As FreqApll
    Public dist As FreqDist
    Public control As Double
End Structure

Public Structure FreqSysclk
    Public fin As Double
    Public xtal As Double
    Public pfd As Double
    Public vco As Double
End Structure

Public Structure FreqInput
    Public ref_diff As Double
    Public ref_dc_lvds As Double
    Public ref_se As Double
    Public auxref As Double
    Public auxnco As Double
    Public iuts As Double
    Public demod As FreqDemod
End Structure

Public Structure FreqDemod
    Public band0 As FreqDemodBand
    Public band1 As FreqDemodBand
End Structure

Public Structure FreqDemodBand
    Public balance As Double
    Public unbalance As Double
End Structure

Public Structure FreqDpll
    Public dpd As Double
    Public ndiv As Double
    Public slow_mode As Double
End Structure

''' <summary>
''' Copying a FreqLim copies both FreqChip values field by field, except the contents of apll.vco,
''' which stay shared.
''' </summary>
Public Structure FreqLim
    Public min As FreqChip
    Public max As FreqChip
End Structure

Public Structure FreqApll
    Public pfd As Double
    ''' <summary>
    ''' Unlike the Double fields beside it, this array is not duplicated when a FreqApll is
    ''' assigned, so edits through one copy show in the other.
    ''' </summary>
    Public vco() As Double
End Structure

Public Structure FreqDist
    Public fout As Double
    Public fin As Double
End Structure
