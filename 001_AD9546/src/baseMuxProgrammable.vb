Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Adds additional functionality to the baseMux class
''' Essentialy allows the number of inputs to be changed by the front facing wizard control
''' </summary>
''' <remarks></remarks>
Public Class baseMuxProgrammable
    Inherits baseMux
#Region "Units"
    ''' <summary>
    ''' The cover is removed and added back last so it draws above the new wiper lines.
    ''' </summary>
    Protected Sub UpdateNumberInputs()
        InitializeNetConnectors()
        MainGrid.Children.Remove(cover)
        For Each wiper In _wipers
            MainGrid.Children.Remove(wiper)
        Next
        ReDim _wipers(_net_io_lindex)
        For i = 0 To _net_io_lindex
            _wipers(i) = New System.Windows.Shapes.Line
            MainGrid.Children.Add(_wipers(i))
        Next

        MainGrid.Children.Add(cover)

        drawMux()
        Update_fill()
    End Sub
#End Region

#Region "Properties"


    ''' <summary>
    ''' Stored as the last input index, so 4 inputs means indices 0 to 3. Every set rebuilds the
    ''' wipers, even if the count is unchanged.
    ''' </summary>
    Public Property Inputs As UInt16
        Set(value As UInt16)
            _net_io_lindex = value - 1
            UpdateNumberInputs()
        End Set
        Get
            Return _net_io_lindex + 1
        End Get
    End Property
#End Region
End Class
