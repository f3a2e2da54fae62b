' Builds and owns the manager objects for every input source of the chip: primary and secondary
' references, optional auxiliary references, auxiliary NCOs and IUTs. Each manager is added both
' to Children and to a named group in inputs. JsonSave and JsonLoad walk those groups in the same
' order, so a child's array position identifies it. Enable changes from the children feed three
' aggregate flags, which are recomputed and announced through property-change notification.
Imports Newtonsoft.Json

''' <summary>
''' This is the primary input source manager. All others should be handled here.
''' </summary>
Public Class InputSourcesManager
    Inherits BaseManager
    ''' <summary>
    ''' Maps each group's name, taken from its first manager, to the live list itself; empty groups
    ''' are never added, so their keys are absent.
    ''' </summary>
    Private inputs As Dictionary(Of String, IEnumerable(Of BaseManager)) = New Dictionary(Of String, IEnumerable(Of BaseManager))

    Protected apiRef As Container

    Public Refs As List(Of RefPrimaryManager) = New List(Of RefPrimaryManager)

    Public AuxRefs As List(Of RefCommonManager) = New List(Of RefCommonManager)

    Public AuxNcos As List(Of AuxNcoManager) = New List(Of AuxNcoManager)

    Public Iuts As List(Of IutsManager) = New List(Of IutsManager)

    Public Sub New(ByRef chip As Container, ByRef mpins As MpinGroupManager)
        Me.Name = "InputSources"
        apiRef = chip

        'Create all of the RefConfig objects for each RefManager
        Dim refConfigs As List(Of refsContainer) = New List(Of refsContainer)
        ' Slot i holds the configuration object for reference i: slots 0, 1, 4 and 5 share
        ' refs(0), and the rest share refs(2); aux reference i later reads slot i.
        For i As Integer = 0 To 7 'We have 8 refs in the AD9546
            If ((i < 2) = True Or (i = 4) Or (i = 5)) Then 'These 4 are primary
                refConfigs.Add(apiRef.refs(0))
            Else 'These are the secondary
                refConfigs.Add(apiRef.refs(2))
            End If
        Next

        For i As Integer = 0 To 3
            Dim refContainer As refsContainer = apiRef.refs(CUShort(i))
            ' Even indices become primary managers and odd ones secondary, so refs 0 and 2 are
            ' primary and refs 1 and 3 are secondary; both fit in Refs because RefSecondaryManager
            ' is a RefPrimaryManager.
            If ((i Mod 2) = 0) Then
                Refs.Add(New RefPrimaryManager(refContainer, refConfigs(i)))
            Else
                Refs.Add(New RefSecondaryManager(refContainer, refConfigs(i)))
            End If
            Children.Add(Refs.Last)
        Next
        For Each rf As RefPrimaryManager In Refs
            AddHandler rf.EnableChanged, AddressOf RefEnableChanged
        Next
        If (Refs.Count > 0) Then
            inputs.Add(Refs.Item(0).Name, Refs)
        End If

        If Globals.HasAuxRefs Then
            ' Aux references follow the four main ones in apiRef.refs; with NumAuxRefs = 2, i runs
            ' from 4 to 5, giving aux indices 0 and 1, both using the refs(0) configuration.
            For i = 4 To (3 + Globals.NumAuxRefs)
                Dim auxRefContainer As refsContainer = apiRef.refs(CUShort(i))
                AuxRefs.Add(New AuxRefManager(auxRefContainer, CUShort(i - 4), mpins, refConfigs(i)))
                Children.Add(AuxRefs.Last)
            Next
        End If
        For Each rf As RefCommonManager In AuxRefs
            AddHandler rf.EnableChanged, AddressOf AuxRefEnableChanged
        Next
        If (AuxRefs.Count > 0) Then
            inputs.Add(AuxRefs.Item(0).Name, AuxRefs)
        End If

        If Globals.HasAuxNcos Then
            For Each ncoN In apiRef._aux_nco
                AuxNcos.Add(New AuxNcoManager(ncoN))
                Children.Add(AuxNcos.Last)
            Next
        End If
        For Each ncoN In AuxNcos
            ' NCOs and IUTs report to the same handler, which folds both lists into one digital
            ' flag.
            AddHandler ncoN.EnableChanged, AddressOf DigitalRefEnableChanged
        Next
        If (AuxNcos.Count > 0) Then
            inputs.Add(AuxNcos.Item(0).Name, AuxNcos)
        End If
        If Globals.HasDigitizedClocking Then
            For Each iut In apiRef.Dclk._Iuts
                Iuts.Add(New IutsManager(iut))
                Children.Add(Iuts.Last)
            Next
        End If
        For Each iut In Iuts
            AddHandler iut.EnableChanged, AddressOf DigitalRefEnableChanged
        Next
        If (Iuts.Count > 0) Then
            inputs.Add(Iuts.Item(0).Name, Iuts)
        End If
        ' Runs last, so every child and handler is already in place.
        ConfigureEventDictionary()
        InitializeEvents()
    End Sub

    Public Overrides Sub JsonSave(ByRef writer As Newtonsoft.Json.JsonWriter)
        writer.WriteStartObject()
        For Each grouping In inputs
            writer.WritePropertyName(grouping.Key)
            writer.WriteStartArray()
            For Each child In grouping.Value
                child.JsonSave(writer)
            Next child
            writer.WriteEndArray()
        Next grouping
        writer.WriteEndObject()
    End Sub

    ''' <summary>
    ''' Keys without a matching group are skipped; array elements are handed to group children by
    ''' position, so the array order must match the order JsonSave wrote.
    ''' </summary>
    Public Overrides Sub JsonLoad(ByVal json As Newtonsoft.Json.Linq.JObject)
        For Each item In json
            If (inputs.ContainsKey(item.Key)) Then
                Dim groupChildren As IEnumerable(Of BaseManager) = inputs.Item(item.Key)
                Dim counter As UInt16 = 0
                Dim group As Newtonsoft.Json.Linq.JArray = CType(item.Value, Newtonsoft.Json.Linq.JArray)
                For Each child In group
                    groupChildren(counter).JsonLoad(CType(child, Newtonsoft.Json.Linq.JObject))
                    counter += 1
                Next
            End If
        Next item
    End Sub

#Region "Manage Input Enables"
    ' Be sure to register new references appropriately in the constructor. To find the "interested" classes,
    ' use the "Find All References" in Visual Studio
    Private Sub RefEnableChanged(ByVal state As Boolean)
        ' A true state settles the answer at once; only a disable forces a scan of every
        ' reference's Enabled flag, including the one that just changed.
        Dim anyEnabled As Boolean = state
        If Not state Then
            For Each manager As BaseManager in Refs
                anyEnabled = anyEnabled Or manager.Enabled
            Next
        End If
        AnyRefEnabled = anyEnabled
        NotifyPropertyChanged("AnyRefEnabled")
    End Sub

    Private Sub AuxRefEnableChanged(ByVal state As Boolean)
        Dim anyEnabled As Boolean = state
        If Not state Then
            For Each manager As BaseManager In AuxRefs
                anyEnabled = anyEnabled Or manager.Enabled
            Next
        End If
        AnyAuxRefEnabled = anyEnabled
        NotifyPropertyChanged("AnyAuxRefEnabled")
    End Sub

    ''' <summary>
    ''' Same pattern as RefEnableChanged, but the scan covers both NCOs and IUTs, since either kind
    ''' counts as a digital reference.
    ''' </summary>
    Private Sub DigitalRefEnableChanged(ByVal state As Boolean)
        Dim anyEnabled As Boolean = state
        If Not state Then
            For Each manager As BaseManager In AuxNcos
                anyEnabled = anyEnabled Or manager.Enabled
            Next
            For Each manager As BaseManager In Iuts
                anyEnabled = anyEnabled Or manager.Enabled
            Next
        End If
        AnyDigitalRefEnabled = anyEnabled
        NotifyPropertyChanged("AnyDigitalRefEnabled")
    End Sub

    ''' <summary>
    ''' Starts true while the other flags start false, and keeps its initial value until some child
    ''' raises EnableChanged.
    ''' </summary>
    Public Property AnyRefEnabled As Boolean = True

    Public Property AnyAuxRefEnabled As Boolean = False

    Public Property AnyDigitalRefEnabled As Boolean = False

    ''' <summary>
    ''' Both capabilities are read from Globals once, when the manager is created.
    ''' </summary>
    Public Property HasDigitalRefs As Boolean = Globals.HasDigitalRefs()

    Public Property HasAuxRefs As Boolean = Globals.HasAuxRefs
#End Region
End Class
