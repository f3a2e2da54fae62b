' Shared paths and file names for exchanging input and output text files with a separate wizard
' executable. The files sit in a folder under the user's roaming application data, and a kernel32
' Sleep pauses for milliseconds.
Partial Public Class Globals

    Public Shared WIZARD_FILE_PATH As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Northwind Instruments\AD9546 Evaluation Software\WizIO\"

    Public Shared WIZARD_FILENAME As String = "AD9546_Wizard.exe"

    Public Shared WIZARD_INPUT_FILENAME As String = "wizard_input.txt"
    Public Shared WIZARD_OUTPUT_FILENAME As String = "wizard_output.txt"
    Public Shared WIZARD_OUTPUT_FREQUENCIES() As String

    Public Shared THIS_WIZARD_INPUT_STRUCTURE As WizardInputStructure

    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

End Class
