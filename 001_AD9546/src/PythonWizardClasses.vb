Imports DortaTor.Memory
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Windows.Forms
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Error handling class to link py and ocra
''' </summary>
''' <remarks></remarks>
Public Class pyWizErrorObject
    Private _objName As String
    Private _state As Boolean
    Private _message As String

    Public Sub New(ByVal objName As String)
        _objName = objName
    End Sub


    Public Property State() As Boolean
        Get
            Return _state
        End Get
        Set(ByVal Value As Boolean)
            _state = Value
        End Set
    End Property

    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(ByVal Value As String)
            _message = Value
        End Set
    End Property


    ''' <summary>
    ''' Builds the Python call that reads the error state, e.g. "vfreq0" gives "vfreq0.ErrState()".
    ''' </summary>
    Public ReadOnly Property PythonStateInput() As String
        Get
            Return _objName & ".ErrState()"
        End Get
    End Property

    Public ReadOnly Property PythonMessageInput() As String
        Get
            Return _objName & ".ErrStr()"
        End Get
    End Property

End Class

''' <summary>
''' Utility for adding values for the Python API to sync up with DORMELIA
''' </summary>
''' <remarks>
''' This class is built for collecting input parameters for writing into python script.
''' Follows the <Buffer -> sanity check -> set --accept--> Value reseted with output Value> </Buffer>
''' When application needs to sync with the python code for wizard, there are two scenarios to bare in mind:
''' The python API being at the top of the hierarchy (do something in python and the change reflects in the View Model Settings)
''' The View Model being at the top of the hierarchy (the change in a particular View Model register will need to be reflected in python)
'''
''' The first is the easier scenario; the weight of the API is pushed down to the View Model. So the math / logic is set in the Python Script
''' which is then synched into the VM (via DORMELIA) and then vice-versa.
''' </remarks>
Public Class pyWizInputParam
    ''' <summary>
    ''' Default Constructor: initialized with the DORMELIA Method name and the parent object (in Python scripting) which holds the method.
    ''' </summary>
    ''' <param name="objName">Object Name is referring to the name of the parent Object which holds this method in the PythonAPI such as "vfreq0"</param>
    ''' <param name="methodName">The name of the DORMELIA method that will be called in the script such as "OutputFrequency" </param>
    ''' <remarks>
    ''' </remarks>
    Public Sub New(ByVal objName As String, ByVal methodName As String, ByVal defaultValue As String)
        ' The buffered copy starts equal to the default, so Update reports no change until a
        ' different string arrives.
        _objName = objName
        _methodName = methodName
        _value = defaultValue
        _buffered = _value
    End Sub
    Public Sub New(ByVal objName As String, ByVal methodName As String, ByVal defaultValue As String, ByVal SaveInclude As Boolean)
        _saveInclude = SaveInclude
        _objName = objName
        _methodName = methodName
        _value = defaultValue
        _buffered = _value
    End Sub
    ''' <summary>
    ''' Differs from the overload above only by the type of the fourth argument: a String picks this
    ''' one, a Boolean picks the save flag.
    ''' </summary>
    Public Sub New(ByVal objName As String, ByVal methodName As String, ByVal defaultValue As String, ByVal errorEvent As String)
        _errorEvent = errorEvent
        _objName = objName
        _methodName = methodName
        _value = defaultValue
        _buffered = _value
    End Sub
Private _value As String = ""
Private _buffered As String = Nothing
Private _errorStr As String = Nothing
Private _errorEvent As String = Nothing
Private _saveInclude As Boolean = True
Private _overWriteValue As Boolean = False
Private _silent As Boolean = False
Private _eqIn As Boolean = False

Private _objName As String
Private _methodName As String

    ''' <summary>
    ''' Creates a Json string to properly save input parameters that need to be recorded in File
    ''' </summary>
    ''' <param name="writer"></param>
    Public Sub JsonStr(ByRef writer As JsonWriter)
        ' The JSON property name is the method name, so two params with the same method name write
        ' the same key.
        writer.WritePropertyName(_methodName)

        'When saving the iClock reference clock multiple decimal point gets written. Only show non floating part. 
        If _value.Replace(" ", "") <> _buffered.Replace(" ", "") AndAlso Method = "DutyCycleDeviation" Then
            Dim tempVal As Long = Int(_buffered)
            If _value <> tempVal.ToString Then
                ' Saving overwrites Value itself, not just the written output.
                _value = tempVal.ToString
            End If
        End If
        writer.WriteValue(_value)

    End Sub

    Public Function Update(ByVal newValue As String) As Object
        ' True when newValue differs from the buffered value, or always while OverWritesInput is
        ' set. Both operands are evaluated because Or does not short-circuit.
        Return (_buffered <> newValue) Or _overWriteValue
    End Function

    Public ReadOnly Property Save() As Boolean
        Get
            Return _saveInclude
        End Get
    End Property

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal Value As String)
            _value = Value
        End Set
    End Property

    Public Property BufferedValue() As String
        Get
            Return _buffered
        End Get
        Set(ByVal Value As String)
            _buffered = Value
        End Set
    End Property

    Public Property ErrorString() As String
        Get
            Return _errorStr
        End Get
        Set(ByVal Value As String)
            _errorStr = Value
        End Set
    End Property

    Public Property OverWritesInput() As Boolean
        Get
            Return _overWriteValue
        End Get
        Set(ByVal Value As Boolean)
            _overWriteValue = Value
        End Set
    End Property

    Public Property IsSilent() As Boolean
        Get
            Return _silent
        End Get
        Set(ByVal Value As Boolean)
            _silent = Value
        End Set
    End Property

    Public Property IsEquationInput() As Boolean
        Get
            Return _eqIn
        End Get
        Set(ByVal Value As Boolean)
            _eqIn = Value
        End Set
    End Property

    'Read only properies for generating python script readily to be appended 
    Public ReadOnly Property PythonInput() As String
        Get
            ' Equation inputs are wrapped in single quotes and _value is inserted verbatim.
            ' Example: "vfreq0", "OutputFrequency", "100" gives vfreq0.OutputFrequency(100), or
            ' vfreq0.OutputFrequency('100') as an equation.
            If IsEquationInput Then
                Return _objName & "." & _methodName & "('" & _value & "')"
            Else
                Return _objName & "." & _methodName & "(" & _value & ")"
            End If
        End Get
    End Property

    Public ReadOnly Property PythonRead() As String
        Get
            Return _objName & "." & _methodName & "()"
        End Get
    End Property

    Public ReadOnly Property Method() As String
        Get
            Return _methodName
        End Get
    End Property

    Public ReadOnly Property ErrorSync() As String
        Get
            Return _errorEvent
        End Get
    End Property

End Class

''' <summary>
''' Utility for adding values for the Python API to sync up with DORMELIA
''' </summary>
''' <remarks></remarks>
Public Class pyWizBitfieldParam
    Private WithEvents _bfRef As BitFieldContainer

    Private _objName As String
    Private _methodName As String
    Private _errDisplay As TextBlock = Nothing
    Private _parent As base_pywiz

    Private _inOnly As Boolean = True
    Private _autoLoad As Boolean = True

    ''' <summary>
    ''' Initialization of the BitField Object for IO and Input handling for the Python wizard methods
    ''' </summary>
    ''' <param name="bfRef">Points to the BitFieldContainer reference - this can be either (a) per register (is the register wrapper) or (b) a per Mode Wrapper (contains a local copy of the register)</param>
    ''' <remarks>
    ''' </remarks>
    Public Sub New(ByRef parent As base_pywiz, ByRef bfRef As BitFieldContainer, ByVal objName As String, ByVal methodName As String)
        _parent = parent
        _bfRef = bfRef
        _objName = objName
        _methodName = methodName

        ' An empty objName keeps the param input-only. A Nothing objName also compares equal to ""
        ' in VB, so it stays input-only too.
        If _objName <> "" Then
            _inOnly = False
        End If
    End Sub

    Public Sub New(ByRef parent As base_pywiz, ByRef bfRef As BitFieldContainer, ByVal objName As String, ByVal methodName As String, ByRef errDisplay As TextBlock)
        _errDisplay = errDisplay
        _parent = parent
        _bfRef = bfRef
        _objName = objName
        _methodName = methodName

        If _objName <> "" Then
            _inOnly = False
        End If
    End Sub

#Region "Data Callers"
    Public Sub Sync2Value()
        _bfRef.SyncBuffered2Value()
    End Sub

    Public Sub Sync2Default()
        _bfRef.SyncBuffered2Default()
    End Sub

    Public Sub Load()
        _bfRef.LoadBufferedValue()
    End Sub

    Public Property BufferedValue() As String
        Get
            Return _bfRef.BufferedValue
        End Get
        Set(ByVal Value As String)
            _bfRef.BufferedValue = Value
        End Set
    End Property


#End Region


#Region "Externally Transmitted data"
    Public Property ErrorString() As String
        Get
            ' Without an error TextBlock, reads return "" and writes are dropped.
            If IsNothing(_errDisplay) Then
                Return ""
            Else
                Return _errDisplay.Text
            End If
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(_errDisplay) Then
                _errDisplay.Text = Value
            End If
        End Set
    End Property

    Public Property AutoLoad() As Boolean
        Get
            Return _autoLoad
        End Get
        Set(ByVal Value As Boolean)
            _autoLoad = Value
        End Set
    End Property


    Public ReadOnly Property PythonInput() As String
        Get
            ' Always a no-argument call. With an empty objName this yields a leading dot, e.g.
            ' ".Method()", which InputOnly flags.
            Return _objName & "." & _methodName & "()"
        End Get
    End Property

    Public ReadOnly Property Method() As String
        Get
            Return _methodName
        End Get
    End Property

    Public ReadOnly Property InputOnly() As Boolean
        Get
            Return _inOnly
        End Get
    End Property

    Public ReadOnly Property BitField() As DortaTor.Memory.BitField
        Get
            Return _bfRef.BitField
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Only BufferedValue changes are forwarded, renamed to the method name, so parent bindings
    ''' keyed by method name refresh.
    ''' </summary>
    Protected Sub Notify_Parent(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Handles _bfRef.PropertyChanged
        If e.PropertyName = "BufferedValue" Then
            _parent.NotifyPropertyChanged(_methodName)
        End If
    End Sub

End Class
