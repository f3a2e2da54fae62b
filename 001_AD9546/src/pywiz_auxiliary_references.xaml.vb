' Manages the group of auxiliary reference controls and their claim on the seven M-pins. The
' constructor registers only the controls allowed by Globals.NumAuxRefs. InitOutputParams creates
' a function-select and an output-enable bitfield parameter for each M-pin, keyed by pin number.
' LoadOutputParameters writes each enabled reference's function code to its chosen pin and clears
' that code from idle pins. RefreshAvailableMPins publishes the pins that no enabled reference
' holds, through the AvailableMPins_Changed event.
Imports System.Collections.Generic
Imports System.Linq
Partial Public Class pywiz_aux_references
    Inherits base_pywiz
    'item lookup, stores the controls for auxiliary reference and provides access to the children collection
    Protected _auxRefs As New Dictionary(Of String, pywiz_auxiliary_reference)

    Private _availableMPins As List(Of String) = New List(Of String) From {"M0", "M1", "M2", "M3", "M4", "M5", "M6"}

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        'store references to auxiliary references, remove ctrl if NumAuxRefs setting doesn't permit it.
        Dim auxRefCtrls As pywiz_auxiliary_reference() = {AuxRef0, AuxRef1, AuxRef2, AuxRef3}
        For Each aux As pywiz_auxiliary_reference In auxRefCtrls
            Select Case aux.AuxRefIndex
                ' With NumAuxRefs of 2, only AuxRefIndex 0 and 1 match. The other controls are
                ' hidden and left out of both dictionaries, so loading and pin bookkeeping ignore
                ' them. A count of 0 gives the empty range 0 To -1 and hides all four.
                Case 0 To Globals.NumAuxRefs - 1
                    _children.Add(aux.Name, aux)
                    _auxRefs.Add(aux.Name, aux)
                Case Else
                    aux.Visibility = Windows.Visibility.Collapsed
            End Select
        Next
    End Sub

    Protected Overrides Sub InitOutputParams()
        'builds and stores references to bit fields implicated in an aux reference buffer group.
        Dim FuncSel As BitFieldContainer
        Dim OE As BitFieldContainer
        ' The keys built here, "Control0" to "Control6" and "OutputEnable0" to "OutputEnable6",
        ' are the ones LoadOutputParameters looks up, so both loops must cover 0 to 6.
        For idx As Integer = 0 To 6
            Select Case idx
                Case 0
                    FuncSel = _apiRef.mpins.mpin0_function_control
                    OE = _apiRef.mpins.mpin0_oe

                Case 1
                    FuncSel = _apiRef.mpins.mpin1_function_control
                    OE = _apiRef.mpins.mpin1_oe
                Case 2
                    FuncSel = _apiRef.mpins.mpin2_function_control
                    OE = _apiRef.mpins.mpin2_oe
                Case 3
                    FuncSel = _apiRef.mpins.mpin3_function_control
                    OE = _apiRef.mpins.mpin3_oe
                Case 4
                    FuncSel = _apiRef.mpins.mpin4_function_control
                    OE = _apiRef.mpins.mpin4_oe
                Case 5
                    FuncSel = _apiRef.mpins.mpin5_function_control
                    OE = _apiRef.mpins.mpin5_oe
                Case Else
                    FuncSel = _apiRef.mpins.mpin6_function_control
                    OE = _apiRef.mpins.mpin6_oe
            End Select

            Dim _tempParam As New pyWizBitfieldParam(Me, FuncSel, "", "Control" + idx.ToString())
            _output_params.Add(_tempParam.Method, _tempParam)

            _tempParam = New pyWizBitfieldParam(Me, OE, "", "OutputEnable" + idx.ToString())
            ' Output enables start buffered at "0", the value LoadOutputParameters treats as an
            ' idle pin.
            _tempParam.BufferedValue = "0"
            _output_params.Add(_tempParam.Method, _tempParam)
        Next
        MyBase.InitOutputParams()
    End Sub

    Public Overrides Sub LoadOutputParameters()


        Dim paramName As String
        Dim oeParam, functionParam As pyWizBitfieldParam
        Dim functionCode As String
            For Each reference In _auxRefs.Values
            ' Disabled references are skipped, so they neither claim a pin nor clear codes from
            ' other pins.
            If Not reference.Enable Then Continue For
            ' Function code for this reference, from its Index 4 to 7: 48, 49, 51 or 52 (the M-pin
            ' functions of aux refs 0 to 3).
            functionCode = (44 + reference.Index() + ((reference.Index() - 4) >> 1)).ToString()
            For mpin_ind = 0 To 6
                paramName = "OutputEnable" + mpin_ind.ToString()
                oeParam = _output_params(paramName)
                paramName = "Control" + mpin_ind.ToString()
                functionParam = _output_params(paramName)
                ' On another pin, the function is reset to default only when that pin's enable
                ' reads "0" and its function still holds this reference's code, which frees a pin
                ' the reference used before. A pin with a nonzero enable keeps its function and
                ' only gets a buffered enable of "0", without a Load.
                If mpin_ind <> reference.Mpin Then
                    oeParam.Sync2Value()
                    If oeParam.BufferedValue = "0" Then
                        'the output is not active, set it as inactive
                        functionParam.Sync2Value()
                        If functionParam.BufferedValue = functionCode Then
                            functionParam.Sync2Default()
                            functionParam.Load()
                        End If
                    Else
                        oeParam.BufferedValue = "0"
                    End If
                Else
                    ' The reference's own pin gets enable "0" and its function code, both written
                    ' with Load.
                    oeParam.BufferedValue = "0"
                    oeParam.Load()
                    functionParam.BufferedValue = functionCode
                    functionParam.Load()
                End If
            Next
        Next
        LoadChildParameters()
    End Sub

    Public Property AvailableMPins As List(Of String)
        Get
            Return Me._availableMPins
        End Get
        Set(ByVal value As List(Of String))
            Me._availableMPins = value
            RaiseEvent AvailableMPins_Changed(Me, New EventArgs())
        End Set
    End Property

    Public Sub RefreshAvailableMPins()
        Dim freePins As List(Of String) = New List(Of String) From {"M0", "M1", "M2", "M3", "M4", "M5", "M6"}
        For Each reference In _auxRefs
            If Not reference.Value.Enable Then Continue For
            ' Remove on a name not in the list does nothing, so two references on one pin cause no
            ' error.
            freePins.Remove(reference.Value.SelectedMPin)
        Next
        ' Assigning through the property, not the field, raises AvailableMPins_Changed on every
        ' refresh.
        Me.AvailableMPins = freePins
    End Sub
    Private Sub pywiz_aux_references_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        Me.RefreshAvailableMPins()
    End Sub

    Public Event AvailableMPins_Changed As EventHandler

End Class
