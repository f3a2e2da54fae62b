' Sets up a debug window whose bindings resolve against the ClockEval from DevCommWrapper. Its
' serial-communication and pin group boxes bind to view models built from the same
' ComponentManager. Each time the window is activated it asks ClockEval to refresh its
' engineering-mode state. The three value converters below turn integers into Booleans and one-bit
' values, BitVectors into direction labels, and indexes into strings and back.
Imports System.Windows
Imports System.Windows.Data
Imports DORMELIA.Evaluation
Imports DORMELIA.Evaluation.Clock
Imports DORMELIA.Evaluation.Views.Components
Imports DORMELIA.Common
Imports DortaTor.Common
Imports DortaTor.Memory
Imports DortaTor.Memory.Wpf

Partial Public Class DebugWindow
    Private _ClockEval As ClockEval = DevCommWrapper.ClockEval
    Private _scvm As SerialCommViewModel = New SerialCommViewModel(DevCommWrapper.ComponentManager)
    Private _pgsvm As PinGroupsViewModel = New PinGroupsViewModel(DevCommWrapper.ComponentManager)

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' The XAML places a sample item directly in Pins, and WPF will not let ItemsSource be used
        ' while Items holds entries, so clear it before the DataContexts below make the PinGroups
        ' binding take effect.
        If Pins.HasItems Then Pins.Items.Clear()

        ' Bindings that have no DataContext of their own resolve against ClockEval, while the two
        ' group boxes below override it with their own view models.
        DataContext = _ClockEval
        gbSerialComm.DataContext = _scvm
        gbPins.DataContext = _pgsvm

    End Sub

    Private Sub DebugWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Runs on every activation, so the engineering-mode state is read again whenever the user
        ' returns to this window.
        _ClockEval.UpdateIsAppInEngMode()
    End Sub

    Private Sub DebugWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub


End Class

Public Class BoolToBitVector
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim intValue As Integer = System.Convert.ToInt32(value)
        ' Any nonzero integer, such as 2 or -1, gives True; a Nothing value converts to 0 and
        ' gives False.
        If intValue Then Return True
        Return False
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Converting a Nothing value to Boolean gives False.
        Dim [boolean] As Boolean = value
        Return New BitVector(1, [boolean])
    End Function
End Class
Public Class BitVectorToInputOutput_Converter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim retBool As Boolean = False
        Dim bitVector As BitVector = TryCast(value, BitVector)

        ' A value that is not a BitVector yields the Boolean False rather than a label.
        If bitVector Is Nothing Then
            Return retBool
        Else
            If bitVector <> 0 Then
                Return "Output"
            Else
                Return "Input"
            End If
        End If
    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
Public Class IntegerToStringConverter
    Implements IValueConverter

    Private _integers As IEnumerable(Of Integer)
    Private _strings As IEnumerable(Of String)

    ''' <summary>
    ''' Convert treats its value as a position in Strings, and ConvertBack parses its text as a
    ''' number and uses that as a position in Integers; "2" returns the third integer.
    ''' </summary>
    Public Sub New(Integers As IEnumerable(Of Integer), Strings As IEnumerable(Of String))
        _integers = Integers
        _strings = Strings
    End Sub

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim index As Integer = System.Convert.ToInt32(value)
        ' A value of 0 selects the first string.
        Return _strings(index)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim sValue As String = CType(value, String)
        Return _integers(CInt(sValue))
    End Function
End Class
