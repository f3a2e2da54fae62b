' Turns peripheral connection events into board-level events, and runs serial bus protocol
' detection and communication verification when a board connects or is swapped.
' ConnectionEventDirector reports ConnectionChanged and HardwareChanged. The handlers route these
' to OnBoardConnect, OnBoardDisconnect or OnBoardChanged, which update the _protocolDetected and
' _commVerified flags and raise the public events. SerialBusTester change events keep the same two
' flags in step and are re-raised as ProtocolChanged and CommunicationStatusChanged. Two bit-field
' watchers copy writes of the LSB-first and SDO-active fields into the SPI protocol settings. The
' engineering-mode flag depends on whether an EngMode.txt file exists.
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports DortaTor.Common
Imports System.Reflection
Imports DortaTor.Hardware.Peripheral
Imports DortaTor.Hardware
Imports System.IO
Imports System.IO.Ports
Imports DortaTor.Hardware.LibUsb
Imports Clock.Components
Imports DORMELIA.Evaluation.Clock.Messages
Imports Clock.Components.ViewModels
Imports System.Windows


Namespace Clock
    Public Class ClockEval

#Region "Objects"

        ''' <summary>
        ''' Source of the peripheral manager, the clock view model and the connection director; it
        ''' must be assigned before anything that reads _pm or _cm.ClockViewModel.
        ''' </summary>
        Private WithEvents _cm As ClockComponentManager = Nothing
        Private WithEvents _pm As PeripheralManagerViewModel = Nothing
        Private WithEvents _CommDetect As SerialBusTester = Nothing
        ''' <summary>
        ''' Set by detection or by the tester's ProtocolDetectedChanged event, and cleared on
        ''' disconnect or board change so the next probe runs again.
        ''' </summary>
        Private _protocolDetected As Boolean = False
        ''' <summary>
        ''' Verification runs only while this is False and _protocolDetected is True; it is cleared
        ''' together with _protocolDetected.
        ''' </summary>
        Private _commVerified As Boolean = False
        Private _ClkDev As ClockDevice = Nothing
        Private WithEvents _ConnectionManager As ConnectionEventDirector = Nothing
        ''' <summary>
        ''' The main window is read when the instance is created, so its Loaded handler can pick up
        ''' a board that was already connected before any ConnectionChanged event arrived.
        ''' </summary>
        Private WithEvents _MainWindow As Window = Application.Current.MainWindow
        Private WithEvents _lsbFirstTracker As ClockBitFieldIOWatcher
        Private WithEvents _sdoActiveTracker As ClockBitFieldIOWatcher
        ''' <summary>
        ''' Written only by UpdateIsAppInEngMode; exposed read-only through isAppInEngMode.
        ''' </summary>
        Private _isAppInEngMode As Boolean = False

#End Region

#Region "Events"

        Event BoardConnect As EventHandler 'event fired when a board is connected
        Event BoardDisconnect As EventHandler 'event fired when a board is discon.
        Event BoardChanged As EventHandler 'event fired when a board is changed
        Event ProtocolChanged As EventHandler  ' event fired when protocol changes
        Event CommunicationStatusChanged As EventHandler ' event fired when verified comm status changes

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="ProductComponentManager"></param>
        ''' <param name="ClkDevice">Clock Device being used in the application</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal ProductComponentManager As ClockComponentManager, _
                       ByVal ClkDevice As ClockDevice)

            _cm = ProductComponentManager
            _pm = _cm.PeripheralManagerViewModel

            _ClkDev = ClkDevice

            Try 'hacky to do this here, but couldn't find a better way.
                ' Both watchers observe writes to device bit fields through the clock view model.
                ' If construction throws, execution continues, and a tracker left as Nothing never
                ' raises Write.
                _lsbFirstTracker = New ClockBitFieldIOWatcher(_cm.ClockViewModel, ClkDevice.LSBFirstBitField)
                _sdoActiveTracker = New ClockBitFieldIOWatcher(_cm.ClockViewModel, ClkDevice.SDOActiveBitField)
            Catch ex As Exception
                'Do Nothing
            End Try


            ' Assigning the WithEvents field attaches the ProtocolDetectedChanged and
            ' CommunicationVerifiedChanged handlers below.
            _CommDetect = _ClkDev.SerialBusTester

            ' Created after _cm is set because the director is built from the component manager;
            ' its events drive all board connect, disconnect and change handling.
            _ConnectionManager = New ConnectionEventDirector(_cm)

            ' The flag is evaluated once here; later file changes are seen only if
            ' UpdateIsAppInEngMode is called again.
            UpdateIsAppInEngMode()

        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property Hardware() As IPeripheralHardware
            Get
                ' Passes through the peripheral manager's selection, which may be Nothing when no
                ' hardware is chosen.
                Return _pm.SelectedHardware
            End Get
        End Property

        Public ReadOnly Property ClockDevice() As ClockDevice
            Get
                Return _ClkDev
            End Get
        End Property

        Public ReadOnly Property isAppInEngMode() As Boolean
            Get
                Return _isAppInEngMode
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Checks for EngMode.txt on the user's desktop and next to the executing assembly;
        ''' engineering mode is True if either exists. For example, the file on the desktop alone
        ''' gives True, and neither gives False. The result replaces the previous value outright.
        ''' </summary>
        Public Sub UpdateIsAppInEngMode()
            Dim fsEngMode As Boolean = False

            'locates the app's path
            Dim strExeFilePath As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
            Dim strDesktopPath As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
            Dim strDesktopEngMode = My.Computer.FileSystem.FileExists(Path.Combine(strDesktopPath, "EngMode.txt"))
            Dim strAppDirEngMode = My.Computer.FileSystem.FileExists(Path.Combine(strExeFilePath, "EngMode.txt"))

            fsEngMode = strDesktopEngMode Or strAppDirEngMode

            Dim alreadyEngMode = _isAppInEngMode
            Dim newEngMode = fsEngMode

            _isAppInEngMode = fsEngMode

        End Sub

#End Region

#Region "Protected Methods"

        ''' <summary>
        ''' Called when the ClockEval detects that a board has been connected. 
        ''' It in turn propogates an event
        ''' </summary>
        ''' <param name="e">Event args</param>
        ''' <remarks></remarks>
        Protected Sub OnBoardConnect(ByVal e As EventArgs)

            ' Probing is skipped when no hardware is selected, but BoardConnect is still raised.
            If Not IsNothing(_pm.SelectedHardware) Then
                _DetectAndTestSerialBus()
            End If

            RaiseEvent BoardConnect(Me, e)
        End Sub

        ''' <summary>
        ''' Called when the clockeval detects that a board has been disconnected.
        ''' IT in turn propogates an event.
        ''' </summary>
        ''' <param name="e">Event Args</param>
        ''' <remarks></remarks>
        Protected Sub OnBoardDisconnect(ByVal e As EventArgs)

            ' Clearing both flags makes the next connect re-run detection and verification from
            ' scratch.
            _protocolDetected = False
            _commVerified = False

            RaiseEvent BoardDisconnect(Me, e)
        End Sub

        ''' <summary>
        ''' Called when the Clockeval detects that the same type of board has been changed and the new board is connected
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Sub OnBoardChanged(ByVal e As EventArgs)

            ' A different board of the same type must be probed again, so both flags are cleared
            ' before detection.
            If Not IsNothing(_pm.SelectedHardware) Then
                _protocolDetected = False
                _commVerified = False

                _DetectAndTestSerialBus()
            End If

            RaiseEvent BoardChanged(Me, e)
        End Sub
        Protected Sub OnProtocolChanged(ByVal e As EventArgs)
            RaiseEvent ProtocolChanged(Me, e)
        End Sub
        Protected Sub OnCommunicationStatusChanged(ByVal e As EventArgs)
            RaiseEvent CommunicationStatusChanged(Me, e)
        End Sub


#End Region

#Region "Private Methods"

        Private Sub _DetectAndTestSerialBus()

            ' Detection comes first, and verification is attempted only after a protocol is
            ' detected. For example, if DetectProtocol returns False, verification is skipped and
            ' both steps are retried on the next connect or change.
            If Not _protocolDetected Then
                _protocolDetected = _CommDetect.DetectProtocol()
            End If

            If Not _commVerified And _protocolDetected Then
                _commVerified = _CommDetect.VerifyCommunication()
            End If

        End Sub

#Region "Event Handlers"


        ''' <summary>
        ''' IsSelectedHardwareConnected decides between the connect path and the disconnect path for
        ''' every connection change.
        ''' </summary>
        Private Sub _ConnectionManager_ConnectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _ConnectionManager.ConnectionChanged

            If _pm.IsSelectedHardwareConnected Then
                OnBoardConnect(e)
            Else
                OnBoardDisconnect(e)
            End If

        End Sub

        Private Sub _ConnectionManager_HardwareChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _ConnectionManager.HardwareChanged
            OnBoardChanged(e)
        End Sub

        ''' <summary>
        ''' The flag is taken from the tester itself when the sender is a SerialBusTester; the
        ''' status event is raised either way.
        ''' </summary>
        Private Sub _CommDetect_CommunicationVerifiedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _CommDetect.CommunicationVerifiedChanged
            Dim s = TryCast(sender, SerialBusTester)
            If s IsNot Nothing Then
                _commVerified = s.CommunicationVerified
            End If
            OnCommunicationStatusChanged(e)
        End Sub

        ''' <summary>
        ''' This mirrors the verification handler: the flag is synced from the sender, then
        ''' ProtocolChanged is raised.
        ''' </summary>
        Private Sub _CommDetect_ProtocolDetectedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _CommDetect.ProtocolDetectedChanged
            Dim s = TryCast(sender, SerialBusTester)
            If s IsNot Nothing Then
                _protocolDetected = s.ProtocolDetected
            End If
            OnProtocolChanged(e)
        End Sub

        Private Sub _MainWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles _MainWindow.Loaded
            ' Fires the connect path once the window loads if a peripheral is selected and its
            ' hardware is already connected.
            If Not IsNothing(_pm.SelectedPeripheral) Then
                If _pm.IsSelectedHardwareConnected Then
                    OnBoardConnect(New EventArgs)
                End If
            End If
        End Sub

        Private Sub _lsbFirstTracker_Write(sender As Object, e As EventArgs) Handles _lsbFirstTracker.Write
            Dim tracker = TryCast(sender, ClockBitFieldIOWatcher)
            If tracker IsNot Nothing Then
                ' A bit-field value of 1 sets LSB-first transfer; any other value clears it.
                If tracker.BitField.Data = 1 Then
                    _cm.ClockViewModel.SpiProtocol.Settings.LsbFirst = True
                Else
                    _cm.ClockViewModel.SpiProtocol.Settings.LsbFirst = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Keeps the SPI connection mode in step with each write to the SDO-active bit field.
        ''' </summary>
        Private Sub _sdoActiveTracker_Write(sender As Object, e As EventArgs) Handles _sdoActiveTracker.Write
            Dim tracker = TryCast(sender, ClockBitFieldIOWatcher)
            If tracker IsNot Nothing Then
                ' A value of 1 maps to four-wire. Any other value maps to three-wire.
                If tracker.BitField.Data = 1 Then
                    _cm.ClockViewModel.SpiProtocol.Settings.Connection = DortaTor.Hardware.Protocols.Spi.SpiConnection.FourWire
                Else
                    _cm.ClockViewModel.SpiProtocol.Settings.Connection = DortaTor.Hardware.Protocols.Spi.SpiConnection.ThreeWire
                End If
            End If
        End Sub

#End Region

#End Region


    End Class

End Namespace
