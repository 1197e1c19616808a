' Stand-in for the CAD host's API (not the real program): the drawing file, a JSON text that Database.ReadDwgFile reads and Database.SaveAs writes.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Keys: layers, blocks (attdefs, dynamicProps), layouts (plot, entities: BlockReference / MLeader with
    ''' attributes), pageSetups, dictionaries (name → xrecord name → [[typeCode, value]]), plotStyleMode, version.
    ''' Handles are hex strings; objects without one get the next free handle.
    ''' </summary>
    Friend Module DrawingFile

        Public Sub Read(db As Database, path As String)
            If Not File.Exists(path) Then Throw New Runtime.Exception("eFileNotFound: " & path)
            Try
                Dim root As JObject = JObject.Parse(File.ReadAllText(path))
                For Each p As JProperty In root.Descendants().OfType(Of JProperty)()
                    If p.Name = "handle" AndAlso p.Value.Type = JTokenType.String Then db.SkipHandlesTo(H(p.Parent))
                Next
                db.InitTables()
                Dim bt As BlockTable = DirectCast(db.BlockTableId.Target(), BlockTable)
                Dim lt As LayerTable = DirectCast(db.LayerTableId.Target(), LayerTable)
                If root("plotStyleMode") IsNot Nothing Then db.PlotStyleMode = CInt(root("plotStyleMode")) <> 0
                If root("version") IsNot Nothing Then db.OriginalFileVersion = CType([Enum].Parse(GetType(DwgVersion), CStr(root("version")), True), DwgVersion)

                For Each o As JObject In Items(root("layers"))
                    lt.Add(New LayerTableRecord With {.Name = CStr(o("name")), .IsLocked = Bool(o("locked"))})
                Next

                For Each o As JObject In Items(root("blocks"))
                    Dim btr As New BlockTableRecord With {.Name = CStr(o("name")), .mOverlay = Bool(o("isOverlay")), .mDynamicOf = CStr(o("dynamicOf"))}
                    btr.mXref = Bool(o("isXref")) OrElse btr.mOverlay
                    btr.mAnonymous = If(o("isAnonymous") Is Nothing, btr.Name.StartsWith("*"), Bool(o("isAnonymous")))
                    db.Add(btr, H(o))
                    bt.Add(btr)
                    For Each a As JObject In Items(o("attdefs"))
                        Dim def As New AttributeDefinition With {.Tag = CStr(a("tag")), .Prompt = If(CStr(a("prompt")), ""), .TextString = If(CStr(a("text")), ""), .Constant = Bool(a("constant"))}
                        db.Add(def, H(a))
                        btr.AppendEntity(def)
                    Next
                    For Each p As JObject In Items(o("dynamicProps"))
                        btr.mDynProps.Add(New DynamicPropertyDefinition With {
                            .Name = CStr(p("name")),
                            .Units = CType([Enum].Parse(GetType(DynamicBlockReferencePropertyUnitsType), If(CStr(p("units")), "NoUnits"), True), DynamicBlockReferencePropertyUnitsType),
                            .Value = Value(p("value")),
                            .Allowed = Items(p("allowed")).Select(AddressOf Value).ToArray()})
                    Next
                Next

                Dim tab As Integer = 0
                For Each o As JObject In Items(root("layouts"))
                    Dim name As String = CStr(o("name"))
                    Dim model As Boolean = If(o("modelType") Is Nothing, name = "Model", Bool(o("modelType")))
                    Dim lay As Layout = db.AddLayout(name, If(o("tabOrder") Is Nothing, tab, CInt(o("tabOrder"))), model, H(o))
                    tab += 1
                    lay.PlotSettingsName = If(CStr(o("pageSetup")), "")
                    If TypeOf o("plot") Is JObject Then lay.ReadJson(DirectCast(o("plot"), JObject))
                    Dim btr As BlockTableRecord = DirectCast(lay.BlockTableRecordId.Target(), BlockTableRecord)
                    For Each e As JObject In Items(o("entities"))
                        ReadEntity(db, bt, lt, btr, e)
                    Next
                Next

                Dim setups As DBDictionary = DirectCast(db.PlotSettingsDictionaryId.Target(), DBDictionary)
                For Each o As JObject In Items(root("pageSetups"))
                    Dim ps As New PlotSettings(Bool(o("modelType"))) With {.PlotSettingsName = CStr(o("name"))}
                    ps.ReadJson(o)
                    setups.SetAt(ps.PlotSettingsName, ps)
                Next

                Dim nod As DBDictionary = DirectCast(db.NamedObjectsDictionaryId.Target(), DBDictionary)
                For Each d As JProperty In Items(root("dictionaries")).OfType(Of JProperty)()
                    Dim dict As New DBDictionary
                    nod.SetAt(d.Name, dict)
                    For Each x As JProperty In d.Value.OfType(Of JProperty)()
                        Dim xr As New Xrecord
                        xr.mData = x.Value.Select(Function(v) New TypedValue(CInt(v(0)), XValue(v(1)))).ToList()
                        dict.SetAt(x.Name, xr)
                    Next
                Next
                db.EnsureDefaults()
            Catch ex As System.Exception
                Throw New Runtime.Exception("eBadDwgFile: " & path & ": " & ex.Message)
            End Try
        End Sub

        Private Sub ReadEntity(db As Database, bt As BlockTable, lt As LayerTable, btr As BlockTableRecord, e As JObject)
            Dim ent As Entity
            Dim block As ObjectId = If(e("block") Is Nothing, ObjectId.Null, bt(CStr(e("block"))))
            Select Case If(CStr(e("type")), "BlockReference")
                Case "BlockReference"
                    Dim p As Double() = Numbers(e("position"), 3)
                    Dim br As New BlockReference(New Point3d(p(0), p(1), p(2)), block)
                    If e("extents") IsNot Nothing Then
                        Dim x As Double() = Numbers(e("extents"), 4)
                        br.mExtents = New Extents3d(New Point3d(x(0), x(1), 0), New Point3d(x(2), x(3), 0))
                    End If
                    For Each v As JProperty In Items(e("dynamicProps")).OfType(Of JProperty)()
                        br.mDyn(v.Name) = Value(v.Value)
                    Next
                    ent = br
                Case "MLeader"
                    ent = New MLeader With {.mBlockId = block}
                Case Else
                    Throw New Runtime.Exception("eBadDwgFile: unknown entity type " & CStr(e("type")))
            End Select
            ent.Layer = If(CStr(e("layer")), "0")
            If Not lt.Has(ent.Layer) Then lt.Add(New LayerTableRecord With {.Name = ent.Layer})
            db.Add(ent, H(e))
            btr.AppendEntity(ent)

            For Each a As JObject In Items(e("attributes"))
                If TypeOf ent Is MLeader Then
                    Dim def As DBObject = DirectCast(block.Target(), BlockTableRecord).Select(Function(id) id.Target()).
                        First(Function(o) TypeOf o Is AttributeDefinition AndAlso String.Equals(DirectCast(o, AttributeDefinition).Tag, CStr(a("tag")), StringComparison.OrdinalIgnoreCase))
                    DirectCast(ent, MLeader).mValues(def.mHandle) = If(CStr(a("text")), "")
                Else
                    Dim att As New AttributeReference With {.Tag = CStr(a("tag")), .TextString = If(CStr(a("text")), ""), .IsMTextAttribute = Bool(a("mtext")), .Layer = ent.Layer}
                    db.Add(att, H(a))
                    DirectCast(ent, BlockReference).AttributeCollection.AppendAttribute(att)
                    If a("field") IsNot Nothing Then att.SetField(New Field(CStr(a("field"))))
                End If
            Next
        End Sub

        ''' <summary>
        ''' The version is stored only as its name, and the text written is the same for every
        ''' DwgVersion. AutoCAD writes the DWG format of the chosen version.
        ''' </summary>
        Public Sub Write(db As Database, path As String, version As DwgVersion)
            Dim root As New JObject From {{"version", version.ToString()}, {"plotStyleMode", If(db.PlotStyleMode, 1, 0)}}
            Dim bt As BlockTable = DirectCast(db.BlockTableId.Target(), BlockTable)

            root("layers") = New JArray(DirectCast(db.LayerTableId.Target(), LayerTable).Select(Function(id) DirectCast(id.Target(), LayerTableRecord)).
                Select(Function(l) New JObject From {{"name", l.Name}, {"locked", l.IsLocked}}))

            Dim blocks As New JArray
            ' Only each block definition's name, flags, attribute definitions and dynamic
            ' properties are written. Any other entities in the definition are not saved, unlike
            ' an AutoCAD save.
            For Each btr As BlockTableRecord In bt.Select(Function(id) id.Target()).Where(Function(b) Not DirectCast(b, BlockTableRecord).IsLayout)
                Dim o As New JObject From {{"name", btr.Name}, {"handle", btr.Handle.ToString()}, {"isXref", btr.mXref And Not btr.mOverlay},
                    {"isOverlay", btr.mOverlay}, {"isAnonymous", btr.IsAnonymous}, {"dynamicOf", btr.mDynamicOf}}
                o("attdefs") = New JArray(btr.Select(Function(id) id.Target()).OfType(Of AttributeDefinition)().
                    Select(Function(d) New JObject From {{"tag", d.Tag}, {"prompt", d.Prompt}, {"text", d.TextString}, {"constant", d.Constant}, {"handle", d.Handle.ToString()}}))
                o("dynamicProps") = New JArray(btr.mDynProps.Select(Function(p) New JObject From {{"name", p.Name}, {"units", p.Units.ToString()},
                    {"value", ToToken(p.Value)}, {"allowed", New JArray(p.Allowed.Select(AddressOf ToToken))}}))
                blocks.Add(o)
            Next
            root("blocks") = blocks

            Dim layouts As New JArray
            For Each entry As DBDictionaryEntry In DirectCast(db.LayoutDictionaryId.Target(), DBDictionary)
                Dim lay As Layout = DirectCast(entry.Value.Target(), Layout)
                Dim plot As New JObject
                lay.WriteJson(plot)
                layouts.Add(New JObject From {{"name", lay.LayoutName}, {"tabOrder", lay.TabOrder}, {"modelType", lay.ModelType},
                    {"handle", lay.Handle.ToString()}, {"pageSetup", lay.PlotSettingsName}, {"plot", plot},
                    {"entities", New JArray(DirectCast(lay.BlockTableRecordId.Target(), BlockTableRecord).Select(Function(id) WriteEntity(id.Target())).Where(Function(t) t IsNot Nothing))}})
            Next
            root("layouts") = layouts

            Dim setups As New JArray
            For Each entry As DBDictionaryEntry In DirectCast(db.PlotSettingsDictionaryId.Target(), DBDictionary)
                Dim ps As PlotSettings = DirectCast(entry.Value.Target(), PlotSettings)
                Dim o As New JObject From {{"name", entry.Key}, {"modelType", ps.ModelType}}
                ps.WriteJson(o)
                setups.Add(o)
            Next
            root("pageSetups") = setups

            Dim dicts As New JObject
            For Each entry As DBDictionaryEntry In DirectCast(db.NamedObjectsDictionaryId.Target(), DBDictionary)
                Dim dict As DBDictionary = TryCast(entry.Value.Target(), DBDictionary)
                ' Only DBDictionary entries other than the layout and page-setup dictionaries are
                ' written, and from each only its xrecords. An AutoCAD save keeps every named
                ' object.
                If dict Is Nothing OrElse entry.Value = db.LayoutDictionaryId OrElse entry.Value = db.PlotSettingsDictionaryId Then Continue For
                Dim o As New JObject
                For Each x As DBDictionaryEntry In dict
                    Dim xr As Xrecord = TryCast(x.Value.Target(), Xrecord)
                    If xr IsNot Nothing Then o(x.Key) = New JArray(xr.mData.Select(Function(v) New JArray(v.TypeCode, ToToken(v.Value))))
                Next
                dicts(entry.Key) = o
            Next
            root("dictionaries") = dicts

            Try
                File.WriteAllText(path, root.ToString(Formatting.Indented))
            Catch ex As System.Exception
                Throw New Runtime.Exception("eFileAccessErr: " & path & ": " & ex.Message)
            End Try
        End Sub

        Private Function WriteEntity(ent As DBObject) As JObject
            Dim o As New JObject From {{"handle", ent.Handle.ToString()}, {"layer", DirectCast(ent, Entity).Layer}}
            If TypeOf ent Is BlockReference Then
                Dim br As BlockReference = DirectCast(ent, BlockReference)
                o("type") = "BlockReference"
                o("block") = br.Name
                o("position") = New JArray(br.Position.X, br.Position.Y, br.Position.Z)
                If br.mExtents.HasValue Then
                    Dim x As Extents3d = br.mExtents.Value
                    ' Only X and Y are kept, so reading the file back sets both Z values to 0.
                    o("extents") = New JArray(x.MinPoint.X, x.MinPoint.Y, x.MaxPoint.X, x.MaxPoint.Y)
                End If
                o("attributes") = New JArray(br.AttributeCollection.Where(Function(id) Not id.IsErased).Select(Function(id) DirectCast(id.Target(), AttributeReference)).
                    Select(Function(a) New JObject From {{"tag", a.Tag}, {"text", a.TextString}, {"mtext", a.IsMTextAttribute}, {"handle", a.Handle.ToString()},
                        {"field", If(a.HasFields, DirectCast(a.GetField().Target(), Field).GetFieldCode(), Nothing)}}))
                o("dynamicProps") = New JObject(br.mDyn.Select(Function(kv) New JProperty(kv.Key, ToToken(kv.Value))))
            ElseIf TypeOf ent Is MLeader Then
                Dim ml As MLeader = DirectCast(ent, MLeader)
                o("type") = "MLeader"
                o("block") = If(ml.mBlockId.IsNull, Nothing, DirectCast(ml.mBlockId.Target(), BlockTableRecord).Name)
                o("attributes") = New JArray(ml.mValues.Select(Function(kv) New JObject From {
                    {"tag", DirectCast(New ObjectId(ml.mDb, kv.Key).Target(), AttributeDefinition).Tag}, {"text", kv.Value}}))
            Else
                ' Any entity in a layout other than a block reference or a multileader is left out
                ' of the file. AutoCAD saves every entity.
                Return Nothing
            End If
            Return o
        End Function

        Private Function Items(t As JToken) As IEnumerable(Of JToken)
            If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Enumerable.Empty(Of JToken)()
            Return t.Children()
        End Function

        Private Function H(o As JToken) As Long
            Dim s As String = CStr(o("handle"))
            Return If(String.IsNullOrEmpty(s), 0, Convert.ToInt64(s, 16))
        End Function

        Private Function Bool(t As JToken) As Boolean
            Return t IsNot Nothing AndAlso t.Type <> JTokenType.Null AndAlso CBool(t)
        End Function

        Private Function Numbers(t As JToken, count As Integer) As Double()
            Dim v As Double() = New Double(count - 1) {}
            Dim i As Integer = 0
            For Each n As JToken In Items(t)
                v(i) = CDbl(n)
                i += 1
            Next
            Return v
        End Function

        ''' <summary>A dynamic-property value: numbers as Double.</summary>
        Private Function Value(t As JToken) As Object
            Select Case t.Type
                Case JTokenType.Integer, JTokenType.Float : Return CDbl(t)
                Case JTokenType.Null : Return Nothing
                Case Else : Return DirectCast(t, JValue).Value
            End Select
        End Function

        ''' <summary>An xrecord value: whole numbers as Integer, others as they are.</summary>
        Private Function XValue(t As JToken) As Object
            If t.Type = JTokenType.Integer Then Return CInt(t)
            Return DirectCast(t, JValue).Value
        End Function

        Private Function ToToken(v As Object) As JToken
            Return If(v Is Nothing, JValue.CreateNull(), JToken.FromObject(v))
        End Function

    End Module

End Namespace
