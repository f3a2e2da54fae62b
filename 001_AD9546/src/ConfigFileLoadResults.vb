''' <summary>
''' Collects the outcome of loading a configuration file and turns it into user-facing text and a
''' message box. Callers set Success, UserInputsLoaded, WizardLoaded and UnknownSettings, and
''' Message reads all four to pick one of three texts. ShowResultsMessage shows that text with a
''' caption and icon chosen from Success alone. All flags start True and UnknownSettings starts as
''' an empty list, so an untouched instance reports plain success.
''' </summary>
Public Class ConfigFileLoadResults
    Public Property Success As Boolean = True

    Public Property UserInputsLoaded As Boolean = True
    Public Property WizardLoaded As Boolean = True
    Public ReadOnly Property UnknownSettingsFound As Boolean
        Get
            Dim result = False
            ' Setting UnknownSettings to Nothing counts the same as an empty list: no unknown
            ' settings found.
            If Not IsNothing(UnknownSettings) AndAlso UnknownSettings.Count > 0 Then
                result = True
            End If
            Return result
        End Get
    End Property
    Public Property UnknownSettings As IEnumerable(Of String) = New List(Of String)

    ''' <summary>
    ''' On full success this returns the success text followed by the unknown-settings note, if any.
    ''' The note is not shown when Success is False.
    ''' </summary>
    Public ReadOnly Property Message As String
        Get
            Dim msg = "Config file loaded successfully!"
            Dim userInputLoadResult As String = ""
            Dim wizardResult As String = ""
            Dim unknownSettingsResult As String = ""
            If UnknownSettingsFound Then
                unknownSettingsResult = vbNewLine & "Note: Some settings could not be loaded." & vbNewLine & "This can occur when loading old configuration files." & vbNewLine & "The unloaded settings will not be saved."
            End If
            If Not UserInputsLoaded Then
                userInputLoadResult = vbNewLine & "Error encountered loading the embedded user inputs."
            End If
            If Not WizardLoaded Then
                wizardResult = vbNewLine & "Error encountered loading the embedded wizard configuration."
            End If

            ' The total-failure text needs all three flags False. Any other failure gets the
            ' partial text with each failed part's line, e.g. Success False and only WizardLoaded
            ' False gives the partial text plus the wizard error line. When Success is True the
            ' two part flags are ignored.
            If Not Success And Not WizardLoaded And Not UserInputsLoaded Then
                msg = "The configuration file could not be loaded!"
            ElseIf Not Success Then
                msg = "Some errors were encountered while loading this file." & userInputLoadResult & wizardResult
            Else
                msg = msg & unknownSettingsResult
            End If
            Return msg
        End Get
    End Property

    Public Sub ShowResultsMessage()
        Dim caption As String = "Configuration File Load Error"
        Dim vbOptions As MsgBoxStyle = MsgBoxStyle.OkOnly
        If Success Then
            caption = "Configuration File Loaded"
            ' OkOnly is zero, so adding the icon style combines the flags.
            vbOptions = vbOptions + MsgBoxStyle.Information
        Else
            vbOptions = vbOptions + MsgBoxStyle.Exclamation
        End If

        MsgBox(Message, vbOptions, caption)
    End Sub
End Class
