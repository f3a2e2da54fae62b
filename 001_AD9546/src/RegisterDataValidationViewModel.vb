Imports System.Text.RegularExpressions
Imports Clock.Components.ViewModels
Imports DortaTor.Common.BitFields
Imports DortaTor.Common
Imports DortaTor.Common.BitVector

''' <summary>
''' View Model responsible for data validation of register data in textual format.
''' </summary>
Public Class RegisterDataValidationViewModel
    Implements System.ComponentModel.INotifyPropertyChanged,
                System.ComponentModel.IDataErrorInfo,
                IRegister

#Region "Properties"
    ' register whose data is being validated and formatted.
    Private WithEvents _wrappedRegister As RegisterViewModel
    Private _dataText As String     ' Register data formatted and stored as text.
    Private _isValid As Boolean     ' register data valid
    Private _dataFormat As RegisterDataTextFormat
    ''' <summary>
    ''' Each value equals its number base (2 or 16), so the format can be passed straight to
    ''' ToString and BitVector.Parse as the base.
    ''' </summary>
    Public Enum RegisterDataTextFormat
        Bin = 2
        Hex = 16
    End Enum
    Private Class RegisterDataFormatInfo
        Public Sub New()
        End Sub
        Public Sub New(ByVal name As String, ByVal numberBase As Integer, ByVal validatePattern As String)
            Me.Name = name
            Me.NumberBase = numberBase
            Me.ValidatePattern = validatePattern
        End Sub
        Public Property ShortName As String = ""
        Public Property Name As String = ""
        Public Property NumberBase As Integer = 0
        Public Property ValidatePattern As String = ""
    End Class
    ' Data format specifications
    Private _DataFormatInfo As Dictionary(Of RegisterDataTextFormat, RegisterDataFormatInfo)

    ' fired when a property changes
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region ' Properties

#Region "Constructor"
    ''' <summary>
    ''' The format table must be filled before RefreshData, and the register set before either.
    ''' IsValid starts True because the initial text comes from the register itself.
    ''' </summary>
    Public Sub New(ByVal register As RegisterViewModel, ByVal dataFormat As RegisterDataValidationViewModel.RegisterDataTextFormat)
        ' initialize data formatting info
        _DataFormatInfo = New Dictionary(Of RegisterDataTextFormat, RegisterDataFormatInfo)
        ' Both patterns also match an empty string; empty text is rejected separately in
        ' ValidateData before the pattern is tried. The regex is built with IgnoreCase, so "A-F" is
        ' accepted too.
        Dim hexPattern As String = "^[a-f0-9]*$"
        Dim binPattern As String = "^[0-1]*$"
        ' Every enum value needs an entry here, because ValidateData looks up the current format
        ' and would throw KeyNotFoundException otherwise.
        _DataFormatInfo.Add(RegisterDataTextFormat.Hex, New RegisterDataFormatInfo("hexadecimal", RegisterDataTextFormat.Hex, hexPattern))
        _DataFormatInfo.Add(RegisterDataTextFormat.Bin, New RegisterDataFormatInfo("binary", RegisterDataTextFormat.Bin, binPattern))
        ' set wrapped register
        _wrappedRegister = register
        ' set data format
        _dataFormat = dataFormat
        ' update data
        RefreshData()
        ' set valid flag
        Me.IsValid = True
    End Sub
#End Region ' Ctor

#Region "Methods"
    ''' <summary>
    ''' Gets or sets the reporting format in which valid data are reported.
    ''' </summary>
    ''' <value>The format used to report valid data</value>
    ''' <returns>A <see cref="RegisterDataTextFormat">data format</see>.</returns>
    Public Property DataFormat As RegisterDataValidationViewModel.RegisterDataTextFormat
        Get
            Return _dataFormat
        End Get
        Set(ByVal value As RegisterDataValidationViewModel.RegisterDataTextFormat)
            ' Changing the format reformats the text from the register data, so any typed but
            ' unaccepted text is discarded.
            If value = _dataFormat Then Return
            _dataFormat = value
            Me.onPropertyChanged("DataFormat")
            Me.RefreshData()
        End Set
    End Property

    ''' <summary>
    ''' Formats wrapped register data as text.
    ''' </summary>
    Public Sub RefreshData()
        ' This overwrites whatever text is held with the register's current value.
        _dataText = _wrappedRegister.Data.ToString(Me._dataFormat)
        Me.onPropertyChanged("Data")
    End Sub

    ''' <summary>
    ''' Gets or sets register data formatted as text.
    ''' </summary>
    ''' <value>The register data formatted as text</value>
    ''' <returns>A <see cref="string">string</see>.</returns>
    Public Property Data As String
        Get
            Return _dataText
        End Get
        Set(ByVal value As String)
            ' Only the text is stored here. The register is updated later, when the binding asks
            ' the "Data" error indexer and validation passes.
            If value = _dataText Then Return
            _dataText = value
            Me.onPropertyChanged("Data")
        End Set
    End Property

    ''' <summary>Gets the data validation state.</summary>
    ''' <value>'True' if the register data text is valid; otherwise, 'False'.</value>
    ''' <returns>A Boolean value.</returns>
    Public Property IsValid As Boolean
        Get
            Return Me._isValid
        End Get
        Private Set(ByVal value As Boolean)
            ' PropertyChanged is raised only when the flag actually changes.
            If value = Me.IsValid Then Return
            _isValid = value
            Me.onPropertyChanged("IsValid")
        End Set
    End Property

    ''' <summary>
    ''' Raises the <see cref="INotifyPropertyChanged">PropertyChanged</see> event.
    ''' </summary>
    ''' <param name="PropertyName">The name of the property</param>
    Protected Sub onPropertyChanged(ByVal PropertyName As String)
        'Raise PropertyChanged
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' Gets the object-level error information.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            ' No object-level error is ever reported; errors are per property through Item.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gets register data validation error information.
    ''' </summary>
    ''' <param name="propertyName">The name of the property for which to retrieve the error information.</param>
    ''' <value>A <see cref="System.String">string</see>.</value>
    Public ReadOnly Property Item(propertyName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Only "Data" is validated. This getter has a side effect: on success it writes the
            ' parsed value into the wrapped register. Other names and valid text return Nothing,
            ' meaning no error.
            If propertyName = "Data" Then
                ' validate data
                Dim val As New BitVector(_wrappedRegister.Data)
                ' perform validation
                Dim msg As String = Me.ValidateData(val)
                If Not (String.IsNullOrEmpty(msg)) Then
                    Me.IsValid = False
                    Return msg
                Else
                    Me._wrappedRegister.Data = val
                    Me.IsValid = True
                End If ' !String.IsNullOrEmpty(msg)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary> Validates the data text and converts it to the specified <paramref name="value">data</paramref>.</summary>
    ''' <param name="value">The value that receives the converted data.</param>
    ''' <returns>A string containing the validation error message.</returns>
    Protected Overridable Function ValidateData(ByRef value As BitVector) As String
        ' An empty message means the text is valid and value has been set.
        Dim msg As String = ""
        Dim pattern As String = _DataFormatInfo(Me.DataFormat).ValidatePattern
        Dim regex As Regex = New Regex(pattern, RegexOptions.IgnoreCase)
        ' Null, empty and whitespace-only text are all rejected here.
        If String.IsNullOrEmpty(_dataText) Or String.IsNullOrWhiteSpace(_dataText) Then
            msg = "Please enter a value!"
            Return msg
        ElseIf Not (regex.IsMatch(_dataText)) Then
            Dim dataTextType As String = _DataFormatInfo(Me.DataFormat).Name
            msg = "Please enter a valid " & dataTextType & " value."
            Return msg
        Else
            ' The digit limit is one character per bit for binary, and bits / 4 for hex. An 8-bit
            ' register allows 2 hex digits: "00FF" trims to "FF" and fits, "F" pads to "0F", and
            ' "1FF" stays 3 digits.
            Dim numChars As Integer
            Select Case Me._dataFormat
                Case RegisterDataValidationViewModel.RegisterDataTextFormat.Bin
                    numChars = _wrappedRegister.Length
                Case RegisterDataValidationViewModel.RegisterDataTextFormat.Hex
                    numChars = _wrappedRegister.Data.Length / 4
            End Select
            ' remove leading zeroes
            Dim regData As String = _dataText.TrimStart("0").PadLeft(numChars, "0")
            ' check #digits
            If regData.Length > numChars Then
                ' Leading zeros were trimmed first, so only significant digits count toward this
                ' limit.
                msg = "The value entered is too big!"
                Return msg
            Else
                Try
                    ' convert data to bit vector
                    ' correct size
                    value = BitVector.Parse(regData, _dataFormat, _wrappedRegister.Length)
                Catch ex As Exception
                    msg = "The value entered is not valid!"
                    Return msg
                End Try
            End If
        End If
        Return msg
    End Function
#End Region ' Methods

#Region "IRegister Implementation"
    ''' <summary>
    ''' Gets or sets the <see cref="BitVector">register data</see>.
    ''' </summary>
    ''' <value>Register data</value>
    ''' <returns>A <see cref="BitVector">bit vector</see>.</returns>
    Private Property IRegister_Data As BitVector Implements DortaTor.Common.IRegister.Data
        Get
            ' Reads pass through to the wrapped register. The setter ignores writes, so register
            ' data changes only through the validated text.
            Return Me._wrappedRegister.Data
        End Get
        Set(ByVal value As BitVector)
            ' no-op
        End Set
    End Property

    ''' <summary>
    ''' Gets the location of the register within the <see cref="IDevice.Memory"/> space.
    ''' </summary>
    ''' <value>The register address</value>
    ''' <returns>An <see cref="Int32">integer</see> value.</returns>
    Public ReadOnly Property Address As Integer Implements DortaTor.Common.IRegister.Address
        Get
            Return Me._wrappedRegister.Address
        End Get
    End Property
#End Region ' IRegister Implementation


End Class
