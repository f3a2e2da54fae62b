' Wraps one register bit field from the clock view model, looked up by a name built from its
' parent hierarchy, and keeps a decimal-string "buffered" value beside the live field data. The
' constructor resolves the field through SyncBitField. SyncExists can then mark it hidden, and the
' SyncBuffered2 methods copy the live or default data into the buffer. LoadBufferedValue sends the
' buffer back through SetBitFieldValue, which sets the field data and writes it through the
' controller. JsonStr emits the current value as a decimal string and can skip fields still at
' their default.
Imports System.ComponentModel
Imports DortaTor.Memory
Imports DortaTor.Common
Imports Newtonsoft.Json
Imports System.Numerics

''' <summary>
''' BitFieldContainer acts a specific version of a general BitField ViewModel. It allostore buffered values that
''' are not physically read or written. Extended functions have been added and complement existing functionality
''' in the BitField class.
''' </summary>
''' <remarks></remarks>
Public Class BitFieldContainer
    Implements INotifyPropertyChanged

    'class data
    Dim _apiname As String
    Dim _jsonname As String
    Dim _parent As hierarchyContainer
    Dim _clkVm As Clock.Components.ViewModels.ClockViewModel
    Dim _bitfield As BitField
    Dim _bufferedValue As String
    ''' <summary>
    ''' False when the lookup failed or the field is hidden. IsSigned, IsReadOnly, IsDefault and
    ''' ValueString then return fallbacks instead of touching _bitfield.
    ''' </summary>
    Dim _exists As Boolean = False
    Dim _readOnlyContent As Boolean = False

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(ByVal name As String, ByVal jsonName As String, ByRef parent As hierarchyContainer)
        'create object

        'extract relevant file data
        _apiname = name
        _jsonname = jsonName
        _parent = parent

        '--------------
        'get needed VM & parameter space data
        _clkVm = DevCommWrapper.GetClockViewModel()
        'check for match
        SyncBitField()

    End Sub

    Public Sub JsonStr(ByRef writer As JsonWriter, ByVal includeDefaults As Boolean)
        ' Only existing fields are written. When includeDefaults is False, fields whose data
        ' equals their default are left out.
        If _exists AndAlso (includeDefaults Or Not IsDefault) Then
            writer.WritePropertyName(JsonName)
            writer.WriteValue(ValueString)
        End If
    End Sub


    Public Sub SyncBitField()
        Try
            ' If GetBitField throws, _bitfield is not assigned, so after the first sync it stays
            ' Nothing. That makes isEmpty True and turns the write methods into no-ops.
            _bitfield = _clkVm.GetBitField(UniqueName)
            _bufferedValue = "0"
            _exists = True
        Catch ex As Exception
            _exists = False
            Console.WriteLine(String.Format("Missing bitfield: {0}", UniqueName))
        End Try
    End Sub
    Public Sub SyncExists()
        'only call if the bitrange exists
        If _exists Then
            ' Must run after SyncBitField. A hidden field is marked as not existing, but _bitfield
            ' is kept, so writes still go through. IsReadOnly is read after the update, so a
            ' hidden field reports not read-only.
            _exists = _bitfield.Implementation.Visible
            _readOnlyContent = IsReadOnly
        End If

    End Sub
    Public Sub SyncBuffered2Value()
        ' Stores the live data as a decimal string, which is the form LoadBufferedValue expects.
        _bufferedValue = CULng(_bitfield.Data).ToString
    End Sub

    Public Sub SyncBuffered2Default()
        _bufferedValue = CULng(_bitfield.Implementation.DefaultData).ToString
    End Sub

    Public Sub SetBitFieldData(ByVal HexValue As String)
        If Not isEmpty Then
            _bitfield.Data = BitVector.Parse(HexValue, 16, _bitfield.Length)
        End If
    End Sub
    Public Sub WriteBitField()
        If Not isEmpty Then
            _clkVm.Controller.WriteBitField(_bitfield)
        End If
    End Sub
    Public Sub SetBitFieldValue(ByVal HexValue As String)
        If Not isEmpty Then
            SetBitFieldData(HexValue)
            WriteBitField()
        End If
    End Sub
    Public Sub LoadBufferedValue()
        ' Hex converts the decimal buffer to hex text, so "255" becomes "FF". SetBitFieldData then
        ' parses that back at the field's width.
        SetBitFieldValue(Hex(_bufferedValue))
    End Sub

    'Access Functions
    Public ReadOnly Property isEmpty() As Boolean
        Get
            Return IsNothing(_bitfield)
        End Get
    End Property
    Public ReadOnly Property UniqueName() As String
        Get
            ' Nested names join the parent's unique name and this name with an underscore and
            ' lowercase the result, so parent "pll0" and name "Ctrl" give "pll0_ctrl". Top-level
            ' names keep their case.
            If _parent.IsTop Then
                Return Me.Name
            Else
                'periods in the parameter ID's break the json file
                Return String.Join("_", {_parent.UniqueName, Me.Name}).ToLower
            End If
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            'return the actual bitfield name (some signals appear multiple times)
            Return _apiname
        End Get
    End Property
    Public ReadOnly Property JsonName() As String
        Get
            'return the actual bitfield name (some signals appear multiple times)
            If _jsonname = "EepromSequence" Then
                Return Name
            Else
                Return _jsonname
            End If
        End Get
    End Property
    Public ReadOnly Property Exists As Boolean
        Get
            Return _exists
        End Get
    End Property
    Public ReadOnly Property ReadOnlyContent As Boolean
        Get
            Return _readOnlyContent
        End Get
    End Property
    Public ReadOnly Property IsSigned As Boolean
        Get
            If _exists Then
                Return _bitfield.UISettings.IsSigned
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property IsReadOnly As Boolean
        Get
            If _exists Then
                Return _bitfield.Implementation.AccessType.Equals(BitFieldAccessType.ReadOnly)
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property IsDefault As Boolean
        Get
            If _exists Then
                Return _bitfield.Implementation.DefaultData.Equals(_bitfield.Data)
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property ValueString As String
        Get
            If _exists Then
                Dim temp As BigInteger
                Dim bits As BitVector = _bitfield.Data
                If _bitfield.UISettings.IsSigned Then
                    'before trying to sign something make sure we aren't being lied to!
                    If (_bitfield.Length Mod 4) <> 0 Then
                        If _bitfield.Data(_bitfield.Length - 1) <> 0 Then
                            ' For a length of 6 this gives 4 * Ceiling(1.5) = 8 bits.
                            Dim nLength As UInt16 = (4 * Math.Ceiling(_bitfield.Length / 4)) 'get pad length
                            bits = BitVector.Parse(_bitfield.Data.ToString, 16, nLength) 'pad
                            bits(nLength - 1, _bitfield.Length) = 15 'set sign bits
                        End If
                    End If
                    ' AllowHexSpecifier reads a leading hex digit of 8 or above as a negative
                    ' two's-complement value, so "FF" yields -1, while the unsigned branch's "0FF"
                    ' yields 255.
                    temp = BigInteger.Parse(bits.ToString, Globalization.NumberStyles.AllowHexSpecifier)
                Else
                    'pad the bitvector to keep a 0 in front otherwise it will be negative
                    temp = BigInteger.Parse("0" + bits.ToString, Globalization.NumberStyles.AllowHexSpecifier)
                End If
                Return temp.ToString 'needed to get byte value
            Else
                Return "Error: Does not Exist"
            End If
        End Get
    End Property

    Public Property BufferedValue() As String
        Get
            Return _bufferedValue
        End Get
        Set(value As String)
            If Not value = _bufferedValue Then
                _bufferedValue = value
                NotifyPropertyChanged("BufferedValue")
            End If
        End Set
    End Property

    Public ReadOnly Property BitField() As BitField
        Get
            Return _bitfield
        End Get
    End Property
    Public ReadOnly Property ClockViewModel() As Clock.Components.ViewModels.ClockViewModel
        Get
            Return _clkVm
        End Get
    End Property


    '----------
    'Notify subroutine
    Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
