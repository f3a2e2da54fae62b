' Checks and chooses how the program talks to the device, working only through the ClockViewModel
' taken from the component manager, whose active register protocol and I2C address it reads and
' changes. DetectProtocol pings the given I2C addresses through I2CGetDevices, selects the first
' that answers, then calls TestComm to look for any meaningful register data. VerifyCommunication
' writes several patterns to one test register through WriteReadTest, checks each read-back and
' then restores the register's earlier value. Only VerifyCommunication updates
' CommunicationVerified.
Imports Clock.Components
Imports Clock.Components.ViewModels

Imports DORMELIA.Evaluation

Imports DortaTor.Hardware
Imports DortaTor.Memory
Imports DortaTor.Common

Public Class DUTComm
  Private _ccm As ClockComponentManager = Nothing
  Private _cvm As ClockViewModel = Nothing
  Private _pvm As PeripheralManagerViewModel = Nothing

  ''' <summary>
  ''' May be Nothing: the Address setter then ignores every value, and DetectProtocol sets the
  ''' protocol to UNKNOWN.
  ''' </summary>
  Private _i2cDUTAddrs As IEnumerable(Of Byte) = Nothing
  Private _TestRegAddr As Integer = 0

  ''' <summary>
  ''' Stays False until VerifyCommunication runs; it holds that method's latest result.
  ''' </summary>
  Private _CommunicationVerified As Boolean

  ''' <summary>
  ''' The component manager is required, since every other member uses the view models taken from it
  ''' here.
  ''' </summary>
  Sub New(ComponentManager As ClockComponentManager, I2C_Addresses As IEnumerable(Of Byte), TestRegisterAddress As Integer)
    If Not IsNothing(ComponentManager) Then
      _ccm = ComponentManager
      _cvm = _ccm.ClockViewModel
      _pvm = _ccm.PeripheralManagerViewModel
    Else
      Throw New ArgumentNullException("ComponentManager")
    End If

    _i2cDUTAddrs = I2C_Addresses
    _TestRegAddr = TestRegisterAddress
  End Sub

  Property Protocol As RegisterProtocolIndicators
    Get
      Return _cvm.ActiveRegisterProtocol
    End Get
    Set(value As RegisterProtocolIndicators)
      _cvm.ActiveRegisterProtocol = value
    End Set
  End Property

  Property Address As Byte
    Get
      Return _cvm.I2CProtocol.Settings.I2CAddress
    End Get
    Set(value As Byte)
      ' With no address list, no check is possible and the current address is kept.
      If Not IsNothing(_i2cDUTAddrs) Then
        If _i2cDUTAddrs.Contains(value) Then
          _cvm.I2CProtocol.Settings.I2CAddress = value
        Else
          Dim msg As String = "Invalid property value.  Valid values = ("
          For Each addr In _i2cDUTAddrs
            msg &= "0x" & addr.ToString("X2") & ","
          Next
          msg &= ")."
          Throw New ArgumentOutOfRangeException("value", msg)
        End If
      End If
    End Set
  End Property

  ReadOnly Property CommunicationVerified As Boolean
    Get
      Return _CommunicationVerified
    End Get
  End Property

  ''' <summary>
  ''' Returns TestComm's result, so True means registers gave data after detection, not that the I2C
  ''' ping succeeded.
  ''' </summary>
  Public Function DetectProtocol() As Boolean
    If _pvm.IsSelectedHardwareConnected Then
      If Not IsNothing(_i2cDUTAddrs) Then
        Dim i2cAddrs = I2CGetDevices(_i2cDUTAddrs)
        If i2cAddrs.Count > 0 Then
          _cvm.I2CProtocol.Settings.I2CAddress = i2cAddrs.First
          _cvm.ActiveRegisterProtocol = RegisterProtocolIndicators.I2C
        Else
          _cvm.ActiveRegisterProtocol = RegisterProtocolIndicators.UNKNOWN
        End If
      Else
        _cvm.ActiveRegisterProtocol = RegisterProtocolIndicators.UNKNOWN
      End If
    End If

    Return TestComm()
  End Function

  Public Function VerifyCommunication() As Boolean
    ' 0xAA and 0x55 are alternating bit patterns, each the inverse of the other, so every data bit
    ' is driven both high and low.
    Dim BitValues() As Byte = {&H01, &HAA, &H55}
    Dim savedTestValue As New BitVector(8)
    Dim WriteReadTestReg As New Register("Test Register", _TestRegAddr, New BitVector(8, 0))

    Dim retVal As Boolean = True
    If _pvm.IsSelectedHardwareConnected Then
      ' The register's current value is read first so that the test does not leave it changed.
      _cvm.Controller.ReadRegister(WriteReadTestReg)
      savedTestValue = WriteReadTestReg.Data

      ' Stops at the first pattern that does not read back as written; for example, if 0xAA fails,
      ' 0x55 is never tried.
      For Each bytVal In BitValues
        retVal = WriteReadTest(bytVal)
        If Not retVal Then
          Exit For
        End If
      Next

      ' The restore runs even after a failed pattern.
      WriteReadTestReg.Data = savedTestValue
      _cvm.Controller.WriteRegister(WriteReadTestReg)
      ' Some controllers only apply written values after an IO update, so one is performed when
      ' the controller reports it.
      If _cvm.Controller.HasIOUpdate Then
        _cvm.Controller.PerformIOUpdate()
      End If
    Else
      retVal = False
    End If
    _CommunicationVerified = retVal
    Return retVal
  End Function


  'Utility Function: I2CGetDevices
  '---------------------------------------------------------------------------
  'Return the addresses in I2CAddresses that answer a ping on the I2C bus
  '---------------------------------------------------------------------------
  Function I2CGetDevices(I2CAddresses As IEnumerable(Of Byte)) As IEnumerable(Of Byte)

    Dim FoundI2CAddresses As New List(Of Byte)

    ' Pinging needs the I2C protocol active; the caller's protocol is put back at the end, so
    ' probing does not change the selection.
    Dim SavedProtocol As Integer = _cvm.ActiveRegisterProtocol
    _cvm.ActiveRegisterProtocol = RegisterProtocolIndicators.I2C
    _cvm.I2CProtocol.SetSpeed(DortaTor.Hardware.Protocols.I2C.I2CSpeed.Normal)
    For Each SlaveAddress In I2CAddresses
      ' Only a Ping result of 1 counts as an answer.
      If _cvm.I2CProtocol.Ping(SlaveAddress) = 1 Then
        FoundI2CAddresses.Add(SlaveAddress)
      End If
    Next
    _cvm.ActiveRegisterProtocol = SavedProtocol

    Return FoundI2CAddresses
  End Function

  Private Function WriteReadTest(TestValue As Byte) As Boolean
    Dim WriteReadTestReg As New Register("Test Register", _TestRegAddr, New BitVector(8, {TestValue}))
    _cvm.Controller.WriteRegister(WriteReadTestReg)
    If _cvm.Controller.HasIOUpdate Then
      _cvm.Controller.PerformIOUpdate()
    End If

    _cvm.Controller.ReadRegister(WriteReadTestReg)

    ' True only when the value read back equals the value just written.
    Return WriteReadTestReg.Data = TestValue
  End Function

  Private Function TestComm() As Boolean
    Dim RegisterRead As Boolean = False
    Dim RegistersRead As Integer = 0
    For Each r In _cvm.RegisterMap.AllRegisters
      _cvm.Controller.ReadRegister(r)
      If r.Data <> &H0 And r.Data <> &HFF Then
        RegisterRead = True
        Exit For
      Else
        ' The check runs before the increment. After 25 reads the count is 25, so the 26th
        ' all-0x00 or all-0xFF read stops the loop and the result is False.
        If RegistersRead = 25 Then
          ' if 25 registers in a row don't change from 0x00 or 0xFF, assume bad communication
          Exit For
        End If
        RegistersRead += 1
      End If

    Next

    Return RegisterRead

  End Function

End Class
