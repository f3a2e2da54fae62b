' Hosts the wizard control wizTop in a window and connects it to the main window's register
' container and chip manager. SetReferences must run after construction and before wizTop is used,
' because it passes the shared references down, sets wizTop's defaults and binds the Load Results
' button to wizTop's InError flag. The wizard inputs are saved to and loaded from JSON of the form
' {"wizard": {"version", "inputs"}}: automatically from a local file on Loaded and Closing, and
' through file dialogs on request. Calculate reveals a flashing Load Results button that a timer
' turns solid after six seconds. Load Results pushes the computed results and then pulses the
' calibrate and sync bitfields.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Windows.Media.Animation
Imports Microsoft.Win32

Partial Public Class frmWizardUpdated

#Region "Variables"

    ''' <summary>
    ''' Copied from MainWindow when the form is constructed, so a later change to
    ''' MainWindow.localFileDir does not move this form's local save file.
    ''' </summary>
    Private localFileDir As String = MainWindow.localFileDir
    Private configExt As String = "json"
    Private configLocalName As String = "wizard_inputs"

    ''' <summary>
    ''' Started by btn_calc_Click and stopped by its own Tick handler, so each Calculate press gives
    ''' one flash-then-solid cycle.
    ''' </summary>
    Private flashTimer As DispatcherTimer = New DispatcherTimer

    ''' <summary>
    ''' Set as the window's DataContext, so XAML bindings to PrimaryColor and SecondaryColor resolve
    ''' against this instance.
    ''' </summary>
    Private _vm As ViewModel = New ViewModel
    ''' <summary>
    ''' Nothing until SetReferences runs; btn_load_Click dereferences it, so Load Results must not
    ''' be usable before then.
    ''' </summary>
    Private _apiRef As Container

    Private Manager As ChipManager

#End Region

#Region "Constructors"

    Public Sub New()
        InitializeComponent()
        Me.DataContext = _vm

        ' Setup the colors of the view model
        _vm.PrimaryColor = Brushes.DarkTurquoise
        _vm.SecondaryColor = Brushes.White

        ' Setup Bindings
        Dim binding1 As New Binding("IsTabFirst")
        binding1.Source = wizTop
        binding1.Mode = BindingMode.OneWay
        ' Through the InvertBoolean converter, Previous is disabled while wizTop reports its first
        ' tab, and Next (below) while it reports its last.
        binding1.Converter = Resources("InvertBoolean")
        btnPrev.SetBinding(UIElement.IsEnabledProperty, binding1)

        Dim binding2 As New Binding("IsTabLast")
        binding2.Source = wizTop
        binding2.Mode = BindingMode.OneWay
        binding2.Converter = Resources("InvertBoolean")
        btnNext.SetBinding(UIElement.IsEnabledProperty, binding2)

        ' One-shot timer that turns the flashing Load Results button solid (see btn_calc_Click).
        AddHandler flashTimer.Tick, AddressOf dispatcherTimer_Tick
        ' TimeSpan(days, hours, minutes, seconds), so the solid animation replaces the flashing
        ' one six seconds after Calculate.
        flashTimer.Interval = New TimeSpan(0, 0, 0, 6)

    End Sub

    ''' <summary>
    ''' The ByRef arguments are only stored; the same objects are shared with the main window. The
    ''' calls below depend on this order: wizTop needs the references before InitParams sets its
    ''' defaults.
    ''' </summary>
    Public Sub SetReferences(ByRef apiRef As Container, ByRef mgmt As ChipManager)
        ' Set the api references so everything links to the Mainwindow
        _apiRef = apiRef

        ' Set the chipManager references so everything links to the mainWindow chipManager
        Manager = mgmt

        ' wizTop is passed as its own top reference, so it acts as the root of the wizard
        ' hierarchy with an empty hierarchy name.
        wizTop.SetReferences(_apiRef, Manager, Me.wizTop)
        wizTop.SetHierarchyName("")

        ' we set the default references for the wizard
        wizTop.InitParams()

        ' Bound here rather than in the constructor so it reads wizTop after its references and
        ' defaults exist; Load Results is enabled only while InError is False.
        Dim b_load As New Binding("InError")
        b_load.Source = wizTop
        b_load.Mode = BindingMode.OneWay
        b_load.Converter = Resources("InvertBoolean")
        btn_load.SetBinding(UIElement.IsEnabledProperty, b_load)

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' A cancelled dialog leaves myFile as Nothing and nothing is loaded; only a failed parse or
    ''' load shows the format message.
    ''' </summary>
    Public Sub LoadConfigurationJson()

        Dim openDialog As New OpenFileDialog()
        openDialog.DefaultExt = ".json"
        openDialog.Filter = "Setup Files (.json)|*.json"

        ' Show open file dialog box
        Dim result? As Boolean = openDialog.ShowDialog()

        Dim myFile As String = Nothing
        ' Process open file dialog box results
        If result = True Then
            ' Open document
            myFile = openDialog.FileName
        End If

        If Not myFile Is Nothing Then
            If Not ParseJsonFile(myFile) Then
                ' Calls Message-Box    
                MsgBox("Unable to parse Setup File due to syntax corruption.  Please check file *format* and compare against functioning file.",
                       MsgBoxStyle.Exclamation,
                       "Setup File Format Error")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any exception, whether from a missing file, bad JSON syntax or the load itself, becomes
    ''' False, so callers just report the failure.
    ''' </summary>
    Public Function ParseJsonFile(ByVal FilePath As String) As Boolean
        Try
            Dim json As JObject = JObject.Parse(My.Computer.FileSystem.
                                                    ReadAllText(FilePath))
            Return LoadJsonFile(json)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False without touching wizTop when the "wizard" key is absent. Otherwise wizTop is
    ''' reset and loaded from "inputs", and SyncInputParameters runs on both success and failure, so
    ''' the display matches whatever state the load reached.
    ''' </summary>
    Public Function LoadJsonFile(ByVal json As JObject) As Boolean

        ' Load the registers from the configuration file
        Dim stateConfig As JObject =
            json.SelectToken("wizard")
        If stateConfig Is Nothing Then Return False
        Try
            wizTop.Reset()
            wizTop.loadJson(stateConfig.Item("inputs"))
            wizTop.SyncInputParameters()
            Return True
        Catch ex As Exception
            wizTop.SyncInputParameters()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same dialog pattern as LoadConfigurationJson: a cancel writes nothing, and success or
    ''' failure is reported with a message box.
    ''' </summary>
    Private Sub SaveConfigurationJson()
        Dim saveDialog As New SaveFileDialog()
        saveDialog.DefaultExt = "." & configExt
        saveDialog.Filter = "Configuration Files (.json)|*.json"

        ' Show save file dialog box
        Dim result? As Boolean = saveDialog.ShowDialog()

        Dim myFile As String = Nothing
        ' Process save file dialog box results
        If result = True Then
            myFile = saveDialog.FileName
        End If

        If Not myFile Is Nothing Then
            If Not SaveWizConfigJsonFile(myFile) Then
                ' Calls Message-Box    
                MsgBox("Unable to save configuration file.  Please " _
                       & "check that save location is available to be written.",
                       MsgBoxStyle.Exclamation,
                       "Configuration File Save Error")
            Else
                MsgBox("Wizard File has been saved to the following location:" _
                       & vbCrLf & vbCrLf & myFile,
                       MsgBoxStyle.Information + MsgBoxStyle.OkOnly,
                       "File Saved")
            End If
        End If
    End Sub

    Private Function SaveWizConfigJsonFile(ByVal filename As String) As Boolean
        Try
            Dim json As String = ExportJson()
            ' Append is False, so an existing file is overwritten. ExportJson runs first, so a
            ' failure while building the JSON leaves the file untouched.
            My.Computer.FileSystem.WriteAllText(filename, json, False)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes to &lt;localFileDir&gt;&lt;separator&gt;wizard_inputs.json; the result is not checked
    ''' by the closing handler.
    ''' </summary>
    Private Function SaveLocalWizConfig() As Boolean
        Dim myFile As String = localFileDir & _
                          System.IO.Path.DirectorySeparatorChar & _
                          configLocalName & "." & configExt
        Return SaveWizConfigJsonFile(myFile)
    End Function

    Private Function LoadLocalWizConfig() As Boolean
        Dim myFile As String = localFileDir & _
                          System.IO.Path.DirectorySeparatorChar & _
                          configLocalName & "." & configExt
        ' A missing local file counts as success, so a first run starts from the defaults without
        ' an error message.
        If Not File.Exists(myFile) Then Return True
        Return ParseJsonFile(myFile)
    End Function

    ''' <summary>
    ''' Builds the whole document in memory and wraps wizTop's "wizard" property in one outer
    ''' object, which is the shape LoadJsonFile later selects from.
    ''' </summary>
    Private Function ExportJson() As String
        Dim sb As StringBuilder = New StringBuilder()
        Dim sw As StringWriter = New StringWriter(sb)
        Dim writer As JsonTextWriter = New JsonTextWriter(sw)
        writer.Formatting = Formatting.Indented
        writer.WriteStartObject()
        WriteWizConfigJson(writer)
        writer.WriteEndObject()
        Return sb.ToString()
    End Function

    Public Sub WriteWizConfigJson(ByRef writer As JsonWriter)

        ' Exceptions from wizTop are passed on, so no file is written and the save reports
        ' failure.
        wizTop.ExportJson(writer)

    End Sub

    ''' <summary>
    ''' Switches the Load Results button from the flashing to the solid storyboards, then stops the
    ''' timer so the switch happens once per Calculate press.
    ''' </summary>
    Public Sub dispatcherTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)

        ' Forcing the CommandManager to raise the RequerySuggested event '
        btn_load.BeginStoryboard(CType(MainWindow.mw.Resources("SolidAnimation"),
                                        System.Windows.Media.Animation.Storyboard))
        btn_load.BeginStoryboard(CType(MainWindow.mw.Resources("SolidAnimation_bb"),
                                        System.Windows.Media.Animation.Storyboard))

        flashTimer.Stop()

        System.Windows.Input.CommandManager.InvalidateRequerySuggested()

    End Sub

    ''' <summary>
    ''' Makes Load Results visible and flashing, then starts the six-second timer that ends the
    ''' flash. My.Settings.Save persists the application settings at the same moment.
    ''' </summary>
    Private Sub btn_calc_Click(sender As Object, e As RoutedEventArgs) Handles btn_calc.Click

        ' Enable the Load Results button
        btn_load.Visibility = Windows.Visibility.Visible
        btn_load.BeginStoryboard(CType(MainWindow.mw.Resources("flashAnimation"), Storyboard))
        btn_load.BeginStoryboard(CType(MainWindow.mw.Resources("flashAnimation_bb"), Storyboard))
        flashTimer.Start()

        My.Settings.Save()

    End Sub

    Private Sub btnPrev_Click(sender As Object, e As RoutedEventArgs) Handles btnPrev.Click
        wizTop.PreviousTab()
    End Sub

    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click
        wizTop.NextTab()
    End Sub

#End Region

#Region "Events"

    Private Sub SaveConfig_Click(sender As Object, e As RoutedEventArgs)
        SaveConfigurationJson()
    End Sub

    Private Sub LoadConfig_Click(sender As Object, e As RoutedEventArgs)
        LoadConfigurationJson()
    End Sub

    ''' <summary>
    ''' Saves the inputs whatever the outcome, then detaches the window from its owner and clears
    ''' the main window's reference to this wizard.
    ''' </summary>
    Private Sub frmWizardUpdated_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Save users current inputs, within temp local JSON file
        SaveLocalWizConfig()

        ' Sets ownership of child window to Nothing - thus avoids closing parent window
        Me.Owner = Nothing
        If Not MainWindow.mw._wiz Is Nothing Then
            MainWindow.mw._wiz = Nothing
        End If

    End Sub

    ''' <summary>
    ''' A missing local file is skipped without this message; other load failures show it.
    ''' </summary>
    Private Sub frmWizardUpdated_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Load the users var and field inputs, from within temp local JSON file
        If Not LoadLocalWizConfig() Then
            MsgBox("Unable to parse wizard configuration file. If issue persists, " & _
                        "please reach out via Engineer Zone.", MsgBoxStyle.Exclamation, _
                        "Configuration File Format Error")
        End If

    End Sub

    ''' <summary>
    ''' Result loading comes first, so the calibrate and sync pulses act on the values just written.
    ''' Each pulse writes 1 then 0 to its bitfield, and calibration is pulsed before sync.
    ''' </summary>
    Private Sub btn_load_Click(sender As Object, e As RoutedEventArgs)
        wizTop.LoadTopResults()

        ' Minimize the Wizard Window
        Me.WindowState = WindowState.Minimized

        'Execute Calibration
        _apiRef.all_calibrate_reg.SetBitFieldValue(Hex(1))
        _apiRef.all_calibrate_reg.SetBitFieldValue(Hex(0))

        'Execute Sync / Update 
        _apiRef.all_sync_reg.SetBitFieldValue(Hex(1))
        _apiRef.all_sync_reg.SetBitFieldValue(Hex(0))

    End Sub

#End Region

    ''' <summary>
    ''' Only the Normal and Minimized states change ResizeMode; a maximized window keeps whatever
    ''' mode it had.
    ''' </summary>
    Private Sub frmWizardUpdated_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        Dim wizWin As Window = TryCast(sender, Window)

        If IsNothing(wizWin) Then
            ' do nothing
        Else
            If wizWin.WindowState = WindowState.Normal Then
                ' Resizes according to above windows height and width
                wizWin.ResizeMode = System.Windows.ResizeMode.CanResizeWithGrip
            End If

            If wizWin.WindowState = WindowState.Minimized Then
                ' Anchors (so dimensions cannot change) to current height and width
                wizWin.ResizeMode = System.Windows.ResizeMode.NoResize
            End If
        End If
    End Sub

End Class

#Region "Defined Classes"

#Region "ViewModel"

''' <summary>
''' Supplies the bindable colours and tab flags for the window's DataContext; every setter raises
''' PropertyChanged with the property's own name, so bound controls refresh on assignment.
''' </summary>
Public Class ViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler _
       Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#Region "Adjustable Settings (only Set)"

    Private _isTabStopped As Boolean = True
    Private _isTabStart As Boolean = False
        
    ''' <summary>
    ''' Sets the same values as the field initializers.
    ''' </summary>
    Public Sub New()
        ' Must first initialize the bools associated with the Property Setters
        Me._isTabStopped = True
        Me._isTabStart = False
    End Sub

#End Region

#Region "Calculated Only Values (only Get)"

    Public Property IsTabbedStopped As Boolean
        Get
            Return _isTabStopped
        End Get
        Set(value As Boolean)
            _isTabStopped = value
            NotifyPropertyChanged("IsTabbedStopped")
        End Set
    End Property

    Public Property IsTabbedStart As Boolean
        Get
            Return _isTabStart
        End Get
        Set(value As Boolean)
            _isTabStart = value
            NotifyPropertyChanged("IsTabbedStart")
        End Set
    End Property

#End Region

    Private _primaryColor As SolidColorBrush = Brushes.DarkTurquoise
    Public Property PrimaryColor As SolidColorBrush
        Get
            Return _primaryColor
        End Get
        Set(value As SolidColorBrush)
            _primaryColor = value
            NotifyPropertyChanged("PrimaryColor")
        End Set
    End Property

    Private _secondaryColor As SolidColorBrush = Brushes.White
    Public Property SecondaryColor As SolidColorBrush
        Get
            Return _secondaryColor
        End Get
        Set(value As SolidColorBrush)
            _secondaryColor = value
            NotifyPropertyChanged("SecondaryColor")
        End Set
    End Property

End Class

#End Region

#End Region
