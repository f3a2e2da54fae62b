' An input box that sends typed text to a wizard equation parameter and reports the converted
' result. InitInputParams registers the parameter under "eqConverter" plus the units, for example
' "eqConverterMHz". Pressing Enter sets Input, which stores the text, pushes it to the wizard and
' then calls SyncResults. When the parameter reports no error, SyncResults signals a change to
' Output and raises Sync with the Precision path.
Imports System.Windows
Imports System.Windows.Controls

Public Class pywiz_number_input
    Inherits base_pywiz
    Dim wizNumberObjBase As String = "eqConverter"

    Dim _units As String = "MHz"
    ''' <summary>
    ''' InitInputParams replaces this field with the parameter it registers in _input_params, and
    ''' Input, Output and ConversionError all read that one.
    ''' </summary>
    Dim input_eq As pyWizInputParam = New pyWizInputParam(wizObj, "Temp", "0")

    Public Event Sync(ByVal valueRef As String) 'add byval as string to pass value to async_gen_wrapper
    Private Event Updated(ByVal sender As Object) 'invisible to other classes
    Sub New()
        InitializeComponent()
    End Sub
    Protected Overrides Sub Update_tooltip()
        MyBase.Update_tooltip()
        in_display.ToolTip = "Click to interface." & vbCr & "Press Enter to latch freq input."
    End Sub
    Protected Overrides Sub InitOutputParams()
    End Sub

    Protected Overrides Sub InitInputParams()
        ' The method name is fixed from _units when this runs, so a later change to Units alters
        ' Precision but not this parameter.
        Dim _input_eq As New pyWizInputParam(wizNumberObjBase & _units, "Input", _default, "ConversionError")
        _input_eq.IsEquationInput = True
        _input_params.Add(_input_eq.Method, _input_eq)
        input_eq = _input_eq
    End Sub

    Public Overrides Sub SyncInputParameters()
        MyBase.SyncInputParameters()
        SyncResults(input_eq)
    End Sub

    Public Property Units As String
        Get
            Return _units
        End Get
        Set(ByVal value As String)
            _units = value
        End Set
    End Property

    Public ReadOnly Property Precision As String
        Get
            ' With the default units this is "eqConverterMHz", then _hierarchyDelimiter, then
            ' "Precision()".
            Return wizNumberObjBase & _units & _hierarchyDelimiter & "Precision()"
        End Get
    End Property

    Public Property Input As String
        Get
            Return input_eq.Value
        End Get
        Set(ByVal value As String)
            ' The value is stored, then sent to the wizard, and only then synced, so SyncResults
            ' sees the error state left by this update.
            input_eq.Value = value
            UpdateWizInputParam(input_eq)
            SyncResults(input_eq)
        End Set
    End Property

    Public ReadOnly Property Output As String
        Get
            Return input_eq.BufferedValue
        End Get
    End Property

    Public ReadOnly Property ConversionError As String
        Get
            ' Reading this property also shows or hides conversion_error, depending on whether an
            ' error string exists.
            If IsNothing(input_eq.ErrorString) Then
                conversion_error.Visibility = System.Windows.Visibility.Collapsed
            Else
                conversion_error.Visibility = System.Windows.Visibility.Visible
            End If
            Return input_eq.ErrorString
        End Get
    End Property

    Protected Sub SyncResults(ByVal sender As Object) Handles Me.Updated
        ' If there is an error, no change is signalled and Sync is not raised.
        If IsNothing(input_eq.ErrorString) Then
            NotifyPropertyChanged("Output")
            RaiseEvent Sync(Precision)
        End If
    End Sub

    Protected Sub input_KeyDown(ByVal sender As Object, ByVal e As Windows.Input.KeyEventArgs) Handles in_display.KeyDown
        'if press enter within textbox, update device and other textboxs
        If e.Key = Windows.Input.Key.Enter Then
            Input = in_display.Text
        End If
    End Sub

End Class
