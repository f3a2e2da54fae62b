' Base node of a register tree that maps bitfields to and from JSON. Each node keeps its own
' bitfields, named child nodes and arrays of child nodes in three dictionaries. Derived
' constructors fill these and then call SyncExists, which rolls presence and read/write content up
' from the children. ConfigJson and ReadOnlyJson walk the tree writing writable or read-only
' bitfields and skipping absent children. loadFromJson walks a parsed JSON tree the same way,
' setting matched bitfields and returning unrecognised string keys; GetUnknownJson collects those
' keys without setting anything.
Imports Clock.Components.ViewModels
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class hierarchyContainer
    Private _apiname As String             '#### String of the name in the _register_instances list of API.
    Private _jsonname As String           '### String of the name in the updated JSON config.
    Private _index As String              '#### Unique label for arrayed object.
    Private _parent As hierarchyContainer 'Reference to parent object.
    Private _clkVm As ClockViewModel
    Private _isTop As Boolean   ' is this the top level of an API class?
    ''' <summary>
    ''' These three flags start False and are only ever OR-ed to True, inside SyncExists.
    ''' </summary>
    Private _exists As Boolean = False
    Private _readOnlyContent As Boolean = False
    Private _writeContent As Boolean = False
    ''' <summary>
    ''' Stores the parent reference but does not register this node with it; only entries in a
    ''' parent's _Levels or _Arrays take part in that parent's JSON output and roll-up.
    ''' </summary>
    Public Sub New(ByVal name As String,
                   ByVal jsonName As String,
                   ByVal index As String,
                   ByRef parent As hierarchyContainer,
                   ByVal IsTop As Boolean)
        _parent = parent
        _index = index
        _apiname = name
        _jsonname = jsonName
        _clkVm = DevCommWrapper.GetClockViewModel
        _isTop = IsTop
    End Sub

    ''' <summary>
    ''' Starts with WriteStartObject, so the caller must already have written the property name or
    ''' be inside an array. Writing _index lets loadFromJson put an array element back at the same
    ''' position.
    ''' </summary>
    Public Sub ConfigJson(ByRef writer As JsonWriter, ByVal includeDefaults As Boolean)
        writer.WriteStartObject()
        If _index <> "" Then
            writer.WritePropertyName("_index")
            writer.WriteValue(_index)
        End If
        For Each bitfield In _BitFields.Values.Where(Function(bf) Not bf.IsReadOnly)
            bitfield.JsonStr(writer, includeDefaults)
        Next

        ' A child with no writable content is skipped even if it exists; for example, a child
        ' whose only existing bitfield is read-only has WriteContent False and is left out, so no
        ' empty objects are written.
        For Each level In _Levels.Values.Where(Function(lv) lv.WriteContent)
            If level.Exists Then
                writer.WritePropertyName(level.JsonName)
                level.ConfigJson(writer, includeDefaults)
            End If
        Next
        For Each levelArray In _Arrays.Values
            Dim arrayExists As Boolean = False
            For Each level In levelArray.Where(Function(lv) lv.WriteContent)
                arrayExists = arrayExists Or level.Exists
            Next
            If arrayExists Then
                ' The _Arrays key is not written; the name comes from element 0, which is read
                ' only when arrayExists is True and so at least one element was visited.
                writer.WritePropertyName(levelArray(0).JsonName)
                writer.WriteStartArray()

                For Each level In levelArray.Where(Function(lv) lv.WriteContent)
                    If level.Exists Then
                        level.ConfigJson(writer, includeDefaults)
                    End If
                Next
                writer.WriteEndArray()
            End If
        Next
        writer.WriteEndObject()
    End Sub

    ''' <summary>
    ''' Mirrors ConfigJson with IsReadOnly and ReadOnlyContent, so the two outputs split the
    ''' bitfields between them.
    ''' </summary>
    Public Sub ReadOnlyJson(ByRef writer As JsonWriter, ByVal includeDefaults As Boolean)
        writer.WriteStartObject()
        If _index <> "" Then
            writer.WritePropertyName("_index")
            writer.WriteValue(_index)
        End If
        For Each bitfield In _BitFields.Values.Where(Function(bf) bf.IsReadOnly)
            bitfield.JsonStr(writer, includeDefaults)
        Next

        For Each level In _Levels.Values.Where(Function(lv) lv.ReadOnlyContent)
            If level.Exists Then
                writer.WritePropertyName(level.JsonName)
                level.ReadOnlyJson(writer, includeDefaults)
            End If
        Next
        For Each levelArray In _Arrays.Values
            Dim arrayExists As Boolean = False
            For Each level In levelArray.Where(Function(lv) lv.ReadOnlyContent)
                arrayExists = arrayExists Or level.Exists
            Next
            If arrayExists Then
                writer.WritePropertyName(levelArray(0).JsonName)
                writer.WriteStartArray()

                For Each level In levelArray.Where(Function(lv) lv.ReadOnlyContent)
                    If level.Exists Then
                        level.ReadOnlyJson(writer, includeDefaults)
                    End If
                Next
                writer.WriteEndArray()
            End If
        Next
        writer.WriteEndObject()
    End Sub
    ''' <summary>
    ''' Returns unknown keys from all depths. A non-object token yields an empty list. Object or
    ''' array properties with no matching _Levels or _Arrays key are skipped silently rather than
    ''' reported.
    ''' </summary>
    Public Function loadFromJson(obj As JToken) As IEnumerable(Of String)
        Dim unknownFields = New List(Of String)
        Dim index As UShort = 0
        If obj.Type = JTokenType.Object Then
            Dim jObj As JObject = obj
            'if it is an object, then loop through properties
            For Each p In jObj
                If p.Value.Type = JTokenType.Object Then
                    If _Levels.ContainsKey(p.Key) Then
                        Dim itemUnknownFields = _Levels.Item(p.Key).loadFromJson(p.Value)
                        unknownFields.AddRange(itemUnknownFields)
                    End If
                ElseIf p.Value.Type = JTokenType.Array Then
                    If _Arrays.ContainsKey(p.Key) Then
                        Dim elements = _Arrays.Item(p.Key)
                        For Each token In p.Value
                            Dim entry As JObject = token
                            If entry.ContainsKey("_index") Then
                                ' _index is used as the element's position in elements. A
                                ' non-numeric value or one outside the array throws.
                                index = Convert.ToUInt16(entry.Item("_index").ToString())
                            Else
                                ' Entries without _index all load into element 0, in order.
                                index = 0
                            End If
                            ' use index if in json
                            Dim itemUnknownFields = elements(index).loadFromJson(token)
                            unknownFields.AddRange(itemUnknownFields)
                        Next
                    End If
                ElseIf p.Value.Type = JTokenType.String Then
                    If _BitFields.ContainsKey(p.Key) Then
                        ' String values are read as decimal and passed on in hex: "255" becomes
                        ' Int64 255 and then "FF". A string that is not a decimal integer throws
                        ' from Convert.ToInt64.
                        _BitFields.Item(p.Key).SetBitFieldValue(Hex(Convert.ToInt64(p.Value.ToString())))
                    ElseIf p.Key <> "_index" And p.Key <> "_name" Then
                        unknownFields.Add(p.Key)
                    End If
                End If
            Next
        End If
        Return unknownFields
    End Function

    ''' <summary>
    ''' Follows the same paths as loadFromJson but sets no bitfields and does not parse string
    ''' values; _index still goes through Convert.ToUInt16.
    ''' </summary>
    Public Function GetUnknownJson(obj As JToken) As IEnumerable(Of String)
        Dim unknownFields As New List(Of String)
        Dim jObj As JObject
        Dim index As UShort = 0
        If obj.Type = JTokenType.Object Then
            jObj = obj
            'if it is an object, then loop through properties
            For Each p In jObj
                If p.Value.Type = JTokenType.Object Then
                    If _Levels.ContainsKey(p.Key) Then
                        Dim itemUnknownFields = _Levels.Item(p.Key).GetUnknownJson(p.Value)
                        unknownFields.AddRange(itemUnknownFields)
                    End If
                ElseIf p.Value.Type = JTokenType.Array Then
                    If _Arrays.ContainsKey(p.Key) Then
                        Dim elements = _Arrays.Item(p.Key)
                        For Each token In p.Value
                            Dim entry As JObject = token
                            If entry.ContainsKey("_index") Then
                                index = Convert.ToUInt16(entry.Item("_index").ToString())
                            Else
                                index = 0
                            End If
                            Dim itemUnknownFields = elements(index).GetUnknownJson(token)
                            unknownFields.AddRange(itemUnknownFields)
                        Next
                    End If
                ElseIf p.Value.Type = JTokenType.String Then
                    If Not _BitFields.ContainsKey(p.Key) Then
                        If p.Key <> "_index" And p.Key <> "_name" Then
                            unknownFields.Add(p.Key)
                        End If
                    End If
                End If
            Next
        End If
        Return unknownFields
    End Function

    ''' <summary>
    ''' Children must already be registered and must have run their own SyncExists, because their
    ''' flags are read as they stand. Calling it again can add content but never clears any.
    ''' </summary>
    Protected Sub SyncExists()
        ''#######Start with bitfields because we'll need those to determine other levels#####''
        For Each bitfield In _BitFields.Values
            bitfield.SyncExists()
            If bitfield.Exists Then
                _exists = True
                ' Example: one existing read-only bitfield plus one existing writable one set both
                ' ReadOnlyContent and WriteContent; bitfields that do not exist contribute
                ' nothing.
                _readOnlyContent = _readOnlyContent Or bitfield.IsReadOnly
                _writeContent = _writeContent Or Not bitfield.IsReadOnly
            End If
        Next
        ''#######Now, check sub-levels#### ''
        For Each level In _Levels.Values
            If level.Exists Then
                _exists = True
                _readOnlyContent = _readOnlyContent Or level.ReadOnlyContent
                _writeContent = _writeContent Or level.WriteContent
            End If
        Next
        '.. and arrays of sub-levels
        For Each array In _Arrays.Values
            For Each level In array
                If level.Exists Then
                    _exists = True
                    _readOnlyContent = _readOnlyContent Or level.ReadOnlyContent
                    _writeContent = _writeContent Or level.WriteContent
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Collects this node's bitfields, then recurses depth first through each _Levels child,
    ''' building a new list on each call.
    ''' </summary>
    Public Function GetAllBitfields() As IEnumerable(Of BitFieldContainer)
        Dim bitfieldList As New List(Of BitFieldContainer)
        For Each bitfield In _BitFields
            bitfieldList.Add(bitfield.Value)
        Next
        For Each Level In _Levels
            bitfieldList.AddRange(Level.Value.GetAllBitfields)
        Next
        Return bitfieldList
    End Function

    Public Function GetEmptyBitFields() As IEnumerable(Of BitFieldContainer)
        Dim bitfieldList = GetAllBitfields()
        Dim EmptyBitfieldList As New List(Of BitFieldContainer)
        For Each bitfield In bitfieldList
            If bitfield.isEmpty Then
                EmptyBitFieldList.Add(bitfield)
            End If
        Next
        Return EmptyBitFieldList
    End Function

    ''' <summary>
    ''' Example: under a top node, a child named channel_profile with index 0 gives
    ''' channel_profile_0, and its child x with no index gives channel_profile_0_x. A top node
    ''' returns an empty string, and a non-top node needs a parent.
    ''' </summary>
    Public ReadOnly Property UniqueName() As String
        Get
            If IsTop Then Return ""
            Dim ThisName As String
            If Not (_index = "") Then
                ThisName = String.Join("_", Me.Name, _index)
            Else
                ThisName = Me.Name
            End If
            If _parent.IsTop Then
                Return ThisName
            Else
                Return String.Join("_", _parent.UniqueName, ThisName)
            End If
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _apiname
        End Get
    End Property

    Public ReadOnly Property JsonName() As String
        Get
            Return _jsonname
        End Get
    End Property

    Public ReadOnly Property Exists() As Boolean
        Get
            Return _exists
        End Get
    End Property

    ''' <summary>
    ''' Changing IsTop after construction changes UniqueName for this node and all of its
    ''' descendants.
    ''' </summary>
    Public Property IsTop() As Boolean
        Get
            Return _isTop
        End Get
        Set(value As Boolean)
            _isTop = value
        End Set
    End Property

    Public ReadOnly Property ReadOnlyContent() As Boolean
        Get
            Return _readOnlyContent
        End Get
    End Property

    Public ReadOnly Property WriteContent() As Boolean
        Get
            Return _writeContent
        End Get
    End Property

    ''' <summary>
    ''' For output to load back, each _Levels and _Arrays key must equal the JsonName that
    ''' ConfigJson writes for that child.
    ''' </summary>
    Protected _BitFields As New Dictionary(Of String, BitFieldContainer)
    Protected _Levels As New Dictionary(Of String, hierarchyContainer)
    Protected _Arrays As New Dictionary(Of String, hierarchyContainer())
End Class
