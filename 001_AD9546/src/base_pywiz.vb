' Builds a tree of WPF user controls that mirror objects in an embedded Python model, moving
' values between on-screen inputs and the model by evaluating Python expressions. Setup runs
' top-down: SetHierarchyName builds each node's dotted object path, SetReferences gives every node
' the same API container, chip manager and top object, and InitParams fills the parameter and
' error collections before marking the node initialized. After that, SyncInputParameters pushes
' inputs into Python, while SyncOutputParameters and SyncErrorObjects pull results back; every
' step recurses through the children dictionary. Property-change events keep XAML bindings
' current, and JsonStr and loadJson save and restore the saved inputs across the same tree.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Collections.Generic
Public Class base_pywiz
    Inherits UserControl
    Implements INotifyPropertyChanged
    Protected _bool2intDict As New Dictionary(Of Boolean, String) From {{False, "0"}, {True, "1"}}
    ''' <summary>
    ''' Reverse map used for error-state strings. "-1" also reads as True, and any other string
    ''' makes the lookup in UpdateWizErrorObject throw KeyNotFoundException.
    ''' </summary>
    Protected _int2boolDict As New Dictionary(Of String, Boolean) From {{"0", False}, {"1", True}, {"-1", True}}

    Private _debug As Boolean = False
    ' allow for hierarchy name changes without breaking communication with ARM controller
    Protected _hierarchyDelimiter As String = "."
    ''' <summary>
    ''' Set only at the end of InitParams. Until then the error queries return False or an empty
    ''' message instead of touching collections that may not be filled yet.
    ''' </summary>
    Protected _initialized As Boolean = False
    Protected _objInit As Boolean = False
    ''' <summary>
    ''' Backs both Enable and ForceDisable, so those two properties always read as opposites.
    ''' </summary>
    Private _forceEnable As Boolean = True
    ''' <summary>
    ''' Full dotted path of this node's Python object, built by SetHierarchyName. It prefixes Python
    ''' calls such as IsDirty() and is the key of this node's own error object.
    ''' </summary>
    Protected wizObj As String = ""
    ''' <summary>
    ''' Fallback text that OutputReturn gives when no bitfield parameter is passed.
    ''' </summary>
    Protected _def As String = "0"
    ''' <summary>
    ''' Index 0 holds the minimum and index 1 the maximum, exposed through _fminimum and _fmaximum.
    ''' </summary>
    Protected _flimits() As Double = {0, 1}
    Protected _fmax As Double = 1
    Protected _updateMethod As String = ""
    Protected _wizHierarchyName As String = ""
    Protected _wizObjName As String = ""
    Protected _apiRef As Container
    Protected _chipManager As ChipManager
    Private _topRef As pywiz_top
    ''' <summary>
    ''' Bitfield results read back from Python in SyncOutputParameters and loaded from the device in
    ''' LoadOutputParameters when flagged AutoLoad.
    ''' </summary>
    Protected _output_params As New Dictionary(Of String, pyWizBitfieldParam)
    Protected _input_params As New Dictionary(Of String, pyWizInputParam)
    ''' <summary>
    ''' Read back from Python together with the outputs during SyncOutputParameters;
    ''' SyncInputParameters does not push them.
    ''' </summary>
    Protected _display_params As New Dictionary(Of String, pyWizInputParam)

    ''' <summary>
    ''' Child nodes keyed by name. JsonStr writes each child under its Name, but loadJson looks up
    ''' by this key, so a saved child reloads only when its key equals its Name.
    ''' </summary>
    Protected _children As New Dictionary(Of String, base_pywiz)
    Protected _error_objects As New Dictionary(Of String, pyWizErrorObject)

    Public Sub New()
        ' Bindings in the XAML resolve against this control's own properties.
        Me.DataContext = Me
    End Sub

    ''' <summary>
    ''' Writes one JSON object holding each input parameter flagged Save, followed by one nested
    ''' object per child, so the output has the same shape as the control tree.
    ''' </summary>
    Public Sub JsonStr(ByRef writer As JsonWriter)
        writer.WriteStartObject()
        Dim prm As pyWizInputParam
        For Each prm In _input_params.Values
            If prm.Save Then
                prm.JsonStr(writer)
            End If
        Next
        Dim obj As base_pywiz
        For Each obj In _children.Values
            writer.WritePropertyName(obj.Name)
            obj.JsonStr(writer)
        Next
        writer.WriteEndObject()
    End Sub

    ''' <summary>
    ''' A property named after an input parameter sets that parameter's Value text, and a property
    ''' named after a child recurses into that child with the nested token. Any other name is only
    ''' logged; array and other token types are logged and ignored.
    ''' </summary>
    Public Sub loadJson(obj As JToken)
        Dim param As KeyValuePair(Of String, JToken)
        If obj.Type = JTokenType.Object Then
            For Each param In DirectCast(obj, JObject)
                If _input_params.ContainsKey(param.Key) Then
                    _input_params(param.Key).Value = param.Value.ToString()
                ElseIf _children.ContainsKey(param.Key) Then
                    _children(param.Key).loadJson(param.Value)
                Else
                    Console.WriteLine("PyWiz - Load Json: Missing Input Parameter = " & param.Key)
                End If
            Next
        ElseIf obj.Type = JTokenType.Array Then
            Console.WriteLine("PyWiz - Load Json: Unexpected JToken Array Type")
            Return
        Else
            Console.WriteLine("PyWiz - Load Json: Unexpected JToken.Type")
            Return
        End If
    End Sub

    ' Updates tooltip with current state information
    Protected Overridable Sub Update_tooltip()
        ' Update Tooltip
    End Sub

    Protected Overridable Sub InitOutputParams()
        ' Load Output Bitfields
    End Sub
    Protected Overridable Sub InitInputParams()
        ' Load Input Parameters
    End Sub
    Protected Overridable Sub InitDisplayParams()
        ' Load Input Parameters
    End Sub
    ''' <summary>
    ''' wizObj must already be set here, because GetErrorMessage later looks up this same key.
    ''' </summary>
    Protected Overridable Sub InitErrorObjects()
        _error_objects.Add(wizObj, New pyWizErrorObject(wizObj))
    End Sub
    Protected Overridable Sub InitCollections()
        ' Initialize container collections
        ' all derived classes will implement their own
    End Sub

    ''' <summary>
    ''' Order is output, input and display parameters, then error objects, then collections, then
    ''' each child. This node's _initialized turns True only after all its descendants have
    ''' finished.
    ''' </summary>
    Public Sub InitParams()
        InitOutputParams()
        InitInputParams()
        InitDisplayParams()
        InitErrorObjects()
        InitCollections()
        Dim obj As base_pywiz
        For Each obj In _children.Values
            obj.InitParams()
        Next
        _initialized = True
    End Sub


    ' this is required because it is set from the derived class in GUI initialization
    ' class is not initizlized until after GUI initialization complete
    Public Overridable Sub SetHierarchyName(ByVal hier As String)
        ' reset memory hierarchy names
        _wizHierarchyName = hier  ' push GUI name through - not used currently (intented for panel/user control nesting)
        ' Example: hier "top." plus wizObjName "pll" gives "top.pll". The trailing delimiter is
        ' trimmed, so a node with no name of its own takes its parent's path.
        wizObj = (hier + wizObjName).TrimEnd(_hierarchyDelimiter)    ' switch to user definable hierarchy delimiter
        Dim obj As base_pywiz
        For Each obj In _children.Values
            ' Each child gets this node's path plus the delimiter, so the child's path extends it,
            ' for example "top.pll.".
            obj.SetHierarchyName(wizObj + _hierarchyDelimiter)
        Next
    End Sub

    ' The API needs to be loaded from the top level - This is a required step
    Public Sub SetReferences(ByRef apiRef As Container, ByRef mgmt As ChipManager, ByRef top As pywiz_top)
        ' Must run before any sync, since TopRef is dereferenced in SyncOutputParameters and
        ' UpdateWizInputParam.
        _apiRef = apiRef
        _chipManager = mgmt
        _topRef = top
        Dim obj As base_pywiz
        For Each obj In _children.Values
            obj.SetReferences(apiRef, mgmt, top)
        Next
    End Sub

    ' Propogates changes to Output Parameters
    ' update all input parameters
    Public Overridable Sub SyncInputParameters() ' - inputBox to Python
        Dim prm As pyWizInputParam
        For Each prm In _input_params.Values
            ' Only parameters flagged Save are pushed. Each push is followed by a notification
            ' named after the parameter's Method, so the bound control rereads it.
            If prm.Save Then
                UpdateWizInputParam(prm)
                NotifyPropertyChanged(prm.Method)
            End If
        Next
        ' synchronize children
        Dim obj As base_pywiz
        For Each obj In _children.Values
            obj.SyncInputParameters()
        Next
    End Sub

    ' Updates all the output parameters if not already loaded -- Python to inputBox
    Protected Sub SyncOutputParameters()
        ' Outputs and display values are re-read only when this Python object reports itself dirty
        ' or the top object forces updates. Children are visited either way, and each checks its
        ' own dirty flag.
        If IsPyDirty() Or TopRef.ForceUpdates Then
            Dim bitfieldParam As pyWizBitfieldParam
            Dim prm As pyWizInputParam
            For Each bitfieldParam In _output_params.Values
                UpdateWizBitfieldParam(bitfieldParam)
            Next
            For Each prm In _display_params.Values
                ReadWizInputParam(prm)
            Next
        End If
        ' synchronize children
        Dim obj As base_pywiz
        For Each obj In _children.Values
            obj.SyncOutputParameters()
        Next
    End Sub

    ' Loads a single register from the ARM - only if there is no local error condition (and buffer is modified)
    Public Overridable Sub LoadOutputParameters()
        ' Register loads are skipped while this node has its own error or is disabled.
        ' LoadChildParameters still runs but does nothing when disabled, so disabling stops the
        ' recursion, while a node in error still loads its children.
        If Not LocalError And Enable Then
            For Each param As pyWizBitfieldParam In _output_params.Values
                If param.AutoLoad Then
                    param.Load()
                End If
            Next
        End If
        LoadChildParameters()
    End Sub

    Protected Overridable Sub LoadChildParameters()
        If Enable Then
            ' Recursively issue load commands to children
            For Each obj As base_pywiz In _children.Values
                obj.LoadOutputParameters()
            Next
        End If
    End Sub

    ' Executes the python input string and rturns the a string output
    Protected Function PythonValue(ByVal input As String, ByRef output As String) As Integer
        Dim err As Integer = -1
        Dim sb As New StringBuilder(512)
        Try
            ' The expression's string form is assigned to the Python variable _result and then
            ' read back. Any text left in sb after the exec is treated as an error message and
            ' returned with -1. A FormatException or NullReferenceException also gives -1, with an
            ' empty output.
            pyExecStr("_result = str(" + input + ")", sb)
            If 0 < sb.Length Then
                output = sb.ToString()
            Else
                pyGetValue("_result", sb)
                output = sb.ToString()
                err = 0       ' Only return success status if the return string is empty
            End If
        Catch ex As FormatException
            output = ""
        Catch ex As NullReferenceException
            output = ""
        End Try
        Return err
    End Function

    ' Executes the python input string and rturns the a string output
    Protected Sub UpdateDisallowError(ByVal input As String, ByRef output As String)
        Dim result As String = ""
        ' Any negative status becomes an exception carrying the expression and the Python message,
        ' so callers never receive a failed result as a value.
        If PythonValue(input, result) < 0 Then
            Throw New System.Exception(input + " unexpected Python Error return: " + result)
        End If
        output = result
    End Sub

    ' Updates Input Bitfields from python model
    Protected Sub UpdateWizBitfieldParam(ByRef bf As pyWizBitfieldParam)
        ' Bitfields flagged InputOnly are never read back from Python.
        If Not IsNothing(bf) AndAlso Not bf.InputOnly Then
            Dim buffer As String = ""
            UpdateDisallowError(bf.PythonInput, buffer)
            If bf.BufferedValue <> buffer Then
                bf.BufferedValue = buffer
            End If
        End If
    End Sub

    Protected Sub UpdateWizInputParam(ByRef param As pyWizInputParam)
        If Not IsNothing(param) Then
            Dim buffer As String = ""
            ' On failure, the error text is kept on the parameter and the model's current value is
            ' re-read through PythonRead, so the display falls back to what Python holds. On
            ' success, the error is cleared; only if Update accepts the result is it stored, and
            ' notifications are sent unless the parameter is silent.
            If PythonValue(param.PythonInput, buffer) < 0 Then
                param.ErrorString = "Error: " + buffer
                ReadWizInputParam(param)
                TopRef.ManageInputUpdate()
                TopRef.ManageErrorDisplay()
            Else
                param.ErrorString = Nothing
                ' converts from input (usually should be a method call)
                If param.Update(buffer) Then        ' return true will update buffer and notify GUI
                    param.BufferedValue = buffer
                    If Not param.IsSilent Then
                        TopRef.ManageInputUpdate()
                        NotifyPropertyChanged(param.Method)
                        TopRef.ManageErrorDisplay()
                    End If
                End If
            End If
            ' ErrorSync names an extra bound property that is refreshed after every attempt,
            ' whether it succeeded or failed.
            If Not IsNothing(param.ErrorSync) Then NotifyPropertyChanged(param.ErrorSync)
        End If
    End Sub

    Protected Sub ReadWizInputParam(ByRef param As pyWizInputParam)
        If Not IsNothing(param) Then
            Dim buffer As String = ""
            UpdateDisallowError(param.PythonRead, buffer)
            param.BufferedValue = buffer
            ' Only parameters flagged OverWritesInput have their editable Value replaced by the
            ' model's reading.
            If param.OverWritesInput Then param.Value = buffer
            NotifyPropertyChanged(param.Method)
        End If
    End Sub

    Protected Sub UpdateWizErrorObject(ByRef obj As pyWizErrorObject)
        If Not IsNothing(obj) Then
            Dim val As String = ""
            UpdateDisallowError(obj.PythonStateInput, val)
            ' The state text must be "0", "1" or "-1". The message is read next and stored whether
            ' or not the state changed; LocalError is notified only on a state change, but
            ' ErrorDisplay always.
            Dim state As Boolean = _int2boolDict(val)
            UpdateDisallowError(obj.PythonMessageInput, val)
            obj.Message = val
            If obj.State <> state Then
                obj.State = state
                NotifyPropertyChanged("LocalError")
            End If
            NotifyPropertyChanged("ErrorDisplay")
        End If
    End Sub

    Protected Function IsPyDirty()
        ' Example: wizObj "top.pll" gives the call "top.pll.IsDirty()". Convert.ToBoolean accepts
        ' only "True" or "False" in any case and throws FormatException otherwise.
        Dim isDirtyCall As String = wizObj + _hierarchyDelimiter + "IsDirty()"
        Dim ret_val As String = ""
        UpdateDisallowError(isDirtyCall, ret_val)
        Return Convert.ToBoolean(ret_val)
    End Function
    Protected Sub SyncErrorObjects()
        ' Update error objects in childen
        For Each obj As base_pywiz In _children.Values
            obj.SyncErrorObjects()
        Next
        ' Update this error object
        For Each obj As pyWizErrorObject In _error_objects.Values
            UpdateWizErrorObject(obj)
        Next
        NotifyPropertyChanged("InError")
    End Sub

    Protected Function IsChildInError()
        If Not _initialized Then Return False
        Dim ret As Boolean = False
        For Each child As base_pywiz In _children.Values
            ' Each child's InError recurses, so the result covers the whole subtree. An
            ' uninitialized child counts as not in error.
            ret = ret Or child.InError
        Next
        Return ret
    End Function

    Protected Overridable Function IsMeInError()
        If Not _initialized Then Return False
        Dim ret As Boolean = False
        For Each err As pyWizErrorObject In _error_objects.Values
            ret = ret Or err.State
        Next
        Return ret
    End Function

    Protected Function GetErrorMessage() As String
        If Not _initialized Then Return ""
        ' Only the error object keyed by this node's own wizObj supplies the text. Other objects
        ' added by overrides of InitErrorObjects affect LocalError but not this message.
        Return _error_objects(wizObj).Message
    End Function

    Protected Function OutputReturn(ByVal val As pyWizBitfieldParam) As String
        If IsNothing(val) Then
            Return _def
        Else
            Return val.BufferedValue
        End If
    End Function

#Region "Properties to be called from XAML bindings and UI level"
    Public Overridable ReadOnly Property LocalError As Boolean
        Get
            Return IsMeInError()
        End Get
    End Property
    Public Overridable ReadOnly Property DescendantError As Boolean
        Get
            Return IsChildInError()
        End Get
    End Property
    Public Overridable ReadOnly Property InError As Boolean
        Get
            Return LocalError Or DescendantError
        End Get
    End Property
    Public ReadOnly Property ErrorDisplay As String
        Get
            Return GetErrorMessage()
        End Get
    End Property
    Public Overridable Property Enable() As Boolean
        Get
            Return _forceEnable
        End Get
        Set(ByVal value As Boolean)
            ' Changes only this node; unlike ForceDisable, it does not reach the children.
            If _forceEnable <> value Then
                _forceEnable = value
                NotifyPropertyChanged("Enable")
            End If
        End Set
    End Property
    Public Overridable Property ForceDisable() As Boolean
        Get
            Return Not _forceEnable
        End Get
        Set(ByVal value As Boolean)
            ' Acts only when the requested value differs from the current one, then pushes the
            ' same value to each child. A child already in that state does nothing, so the
            ' recursion stops there.
            If _forceEnable = value Then
                _forceEnable = Not value
                Dim obj As base_pywiz
                For Each obj In _children.Values
                    obj.ForceDisable = value
                Next
                NotifyPropertyChanged("Enable")
            End If
        End Set
    End Property
    Public ReadOnly Property ApiRef() As Container
        Get
            Return _apiRef
        End Get
    End Property
    Protected ReadOnly Property TopRef() As pywiz_top
        Get
            Return _topRef
        End Get
    End Property
    Public Overridable Property wizObjName() As String
        Get
            Return _wizObjName
        End Get
        Set(ByVal value As String)
            _wizObjName = value
        End Set
    End Property
    Public Property ObjInitialized() As Boolean
        Get
            Return _objInit
        End Get
        Set(ByVal Value As Boolean)
            _objInit = Value
            NotifyPropertyChanged("ObjInitialized")
        End Set
    End Property
    Public Overridable Property updateMethod() As String
        Get
            Return _updateMethod
        End Get
        Set(ByVal value As String)
            _updateMethod = value
        End Set
    End Property
    Public Overridable Property _default() As String
        Get
            Return _def
        End Get
        Set(ByVal value As String)
            _def = value
        End Set
    End Property
    Public Overridable Property _fminimum() As Double
        Get
            Return _flimits(0)
        End Get
        Set(ByVal value As Double)
            _flimits(0) = value
        End Set
    End Property
    Public Overridable Property _fmaximum() As Double
        Get
            Return _flimits(1)
        End Get
        Set(ByVal value As Double)
            _flimits(1) = value
        End Set
    End Property
    Public ReadOnly Property Debugging() As Visibility
        Get
            ' Lets XAML show debug-only elements when _debug is True.
            If _debug Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

#End Region

#Region "Property change Trigger"
    'XAML Bindings are initialzed after UIobject is created, but before service is activated
    '  Service loads registers at UIobject activation time
    '  UIobject is activated at publish/subscribe
    Public Event PropertyChanged(ByVal obj As Object, ByVal e As PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

    ''' <summary>
    ''' Handler for a routed event; it reloads this node's registers and then its subtree's.
    ''' </summary>
    Protected Sub LoadResults(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        LoadOutputParameters()
    End Sub
    Protected Sub Me_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub
End Class
