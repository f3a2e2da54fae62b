Imports DortaTor
Imports Clock.Components.ViewModels

''' <summary>
''' View model to drive and enable search in register table
''' </summary>
''' <remarks></remarks>
Public Class SerialCommRegisterViewModel
    Inherits RegisterViewModel

    Sub New(register As Memory.Register)
        MyBase.New(register)
    End Sub

    ''' <summary>
    ''' Search Text 
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property SearchText As String
        Get
            ' Rebuilt on every read, so the text follows changes to engineering mode.
            _SearchText = getSearchText()
            Return getSearchText()

        End Get
    End Property

    Private _SearchText As String = getSearchText()

    ''' <summary>
    ''' Show Search text
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' Returning the search text lets a text search match on both address and name.
        Return SearchText
    End Function

    ''' <summary>
    ''' Create text string for documentation and hex value
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getSearchText() As String
        Dim rString As String
        ' Registers at or above EngKeyAddress show "RESERVED" unless the app is in engineering
        ' mode.
        If Address < DevCommWrapper.ClockEval.ClockDevice.EngKeyAddress Or DevCommWrapper.ClockEval.isAppInEngMode Then
            rString = Documentation.DisplayName
        Else
            rString = "RESERVED"
        End If

        ' For example, address 0x1A gives "001A Hex  " followed by the name.
        Return Address.ToString("X4") & " Hex  " & rString
    End Function
End Class
