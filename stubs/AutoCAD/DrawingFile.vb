' Stand-in for AutoCAD's DWG reading and writing (AutoCAD can't be had here): a drawing file of the
' stand-in is a small XML document of its own, for example:
'   <drawing version="AC1032">
'     <layer name="0"/>
'     <block name="*Paper_Space"><entity type="Line" layer="0"/>
'       <insert block="Base" layer="Xrefs" x="0" y="0" z="0"/></block>
'     <xref name="Base" path="..\base.dwg"/>
'     <layout name="A1" block="*Paper_Space" plotsettings="A1 PDF"/>
'     <plotsettings name="A1 PDF" model="false" device="DWG To PDF.pc3" media="ISO_A1"/>
'     <dictionary name="APP"><xrecord name="KEY"><value code="1">text</value></xrecord></dictionary>
'   </drawing>
' Reading fills in layer 0, *Model_Space and the Model layout when absent, the layers entities use,
' the blocks inserts and layouts name. Top-level dictionary/xrecord elements are the named objects
' dictionary's entries.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports AcException = Autodesk.AutoCAD.Runtime.Exception

Namespace Autodesk.AutoCAD.DatabaseServices
    ''' <summary>
    ''' Read rebuilds the database from the drawing's elements in a fixed order: layers, then every
    ''' block record before any entity, xrefs, entities and inserts, layouts, plot settings, and
    ''' finally dictionaries. Write emits the same elements back. It leaves out the layout and
    ''' plot-settings dictionaries from the named objects dictionary, because those are already
    ''' written as layout and plotsettings elements. Reading the output again would otherwise
    ''' produce them twice. Any element that names a missing layer or block creates it while
    ''' reading.
    ''' </summary>
    Friend Module DrawingFile
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Private Function Attr(e As XElement, name As String, Optional def As String = "") As String
            Dim a = e.Attribute(name)
            Return If(a Is Nothing, def, a.Value)
        End Function

        Private Function Num(e As XElement, name As String) As Double
            Dim d As Double
            Double.TryParse(Attr(e, name, "0"), NumberStyles.Float, Inv, d)
            Return d
        End Function

        ' An attribute, left out when its value is empty.
        Private Function Opt(name As String, value As String) As XAttribute
            Return If(String.IsNullOrEmpty(value), Nothing, New XAttribute(name, value))
        End Function

        Sub Read(db As Database, fileName As String)
            If Not IO.File.Exists(fileName) Then Throw New AcException(ErrorStatus.CantOpenFile, "Cannot open file " & fileName)
            Dim root As XElement
            Try
                root = XDocument.Load(fileName).Root
            Catch ex As System.Exception
                Throw New AcException(ErrorStatus.BadDwgHeader, "Not a drawing file: " & fileName)
            End Try
            If root.Name.LocalName <> "drawing" Then Throw New AcException(ErrorStatus.BadDwgHeader, "Not a drawing file: " & fileName)
            db.Clear()
            Dim version As DwgVersion = DwgVersion.Current
            If Not [Enum].TryParse(Attr(root, "version", "Current"), True, version) Then version = DwgVersion.Current
            db.SetOriginalVersion(version)

            db.EnsureLayer("0")
            For Each e In root.Elements("layer")
                db.EnsureLayer(Attr(e, "name"))
            Next
            db.AddBlock(BlockTableRecord.ModelSpace)
            ' All block records first, so that inserts may name blocks written after them.
            For Each e In root.Elements("block")
                If Not db.Blocks.Has(Attr(e, "name")) Then db.AddBlock(Attr(e, "name"))
            Next
            For Each e In root.Elements("xref")
                db.AttachXref(Attr(e, "path"), Attr(e, "name"))
            Next
            For Each e In root.Elements("block")
                Dim btr = CType(db.Blocks.Find(Attr(e, "name")), BlockTableRecord)
                For Each x In e.Elements()
                    Dim ent As Entity
                    If x.Name.LocalName = "entity" Then
                        ent = New Entity(Attr(x, "type", "Entity"))
                    ElseIf x.Name.LocalName = "insert" Then
                        Dim target = db.Blocks.Find(Attr(x, "block"))
                        If target Is Nothing Then target = db.AddBlock(Attr(x, "block"))
                        ent = New BlockReference(New Point3d(Num(x, "x"), Num(x, "y"), Num(x, "z")), target.ObjectId)
                    Else
                        Continue For
                    End If
                    ent.Layer = Attr(x, "layer", "0")
                    db.EnsureLayer(ent.Layer)
                    btr.AppendEntity(ent)
                Next
            Next

            Dim model = CType(db.Blocks.Find(BlockTableRecord.ModelSpace), BlockTableRecord)
            If Not root.Elements("layout").Any(Function(e) String.Equals(Attr(e, "name"), "Model", StringComparison.OrdinalIgnoreCase)) Then
                db.AddLayout("Model", model, True)
            End If
            For Each e In root.Elements("layout")
                Dim blockName As String = Attr(e, "block")
                Dim btr = CType(db.Blocks.Find(blockName), BlockTableRecord)
                If btr Is Nothing Then btr = db.AddBlock(If(blockName = "", BlockTableRecord.PaperSpace, blockName))
                Dim lay = db.AddLayout(Attr(e, "name"), btr, btr Is model)
                lay.PlotSettingsName = Attr(e, "plotsettings")
                lay.SetDevice(Attr(e, "device"), Attr(e, "media"))
            Next
            For Each e In root.Elements("plotsettings")
                Dim ps As New PlotSettings(Attr(e, "model", "false").ToLowerInvariant() = "true")
                ps.PlotSettingsName = Attr(e, "name")
                ps.SetDevice(Attr(e, "device"), Attr(e, "media"))
                ps.AddToPlotSettingsDictionary(db)
            Next
            ' Every top-level element is passed in, but ReadEntry acts only on dictionary and
            ' xrecord elements, so layers, blocks and layouts are skipped here.
            For Each e In root.Elements()
                ReadEntry(db.Nod, e)
            Next
        End Sub

        Private Sub ReadEntry(dict As DBDictionary, e As XElement)
            If e.Name.LocalName = "dictionary" Then
                Dim d As New DBDictionary
                dict.SetAt(Attr(e, "name"), d)
                For Each c In e.Elements()
                    ReadEntry(d, c)
                Next
            ElseIf e.Name.LocalName = "xrecord" Then
                Dim values = e.Elements("value").Select(Function(v) ParseValue(CInt(Attr(v, "code", "1")), v.Value))
                dict.SetAt(Attr(e, "name"), New Xrecord With {.Data = New ResultBuffer(values.ToArray())})
            End If
        End Sub

        ' Group codes of reals and integers get those types back; others stay text.
        Private Function ParseValue(code As Integer, text As String) As TypedValue
            Dim d As Double, i As Integer
            Select Case code
                Case 10 To 59, 110 To 149, 210 To 239, 1010 To 1059
                    If Double.TryParse(text, NumberStyles.Float, Inv, d) Then Return New TypedValue(code, d)
                Case 60 To 99, 170 To 179, 270 To 289, 370 To 389, 400 To 409, 1060 To 1071
                    If Integer.TryParse(text, NumberStyles.Integer, Inv, i) Then Return New TypedValue(code, i)
            End Select
            Return New TypedValue(code, text)
        End Function

        Sub Write(db As Database, fileName As String, version As DwgVersion)
            Dim root As New XElement("drawing", New XAttribute("version", If(version = DwgVersion.Current, "AC1032", version.ToString())))
            For Each r In db.Layers.Records
                root.Add(New XElement("layer", New XAttribute("name", r.Name)))
            Next
            For Each b As BlockTableRecord In db.Blocks.Records
                If b.IsFromExternalReference Then
                    root.Add(New XElement("xref", New XAttribute("name", b.Name), New XAttribute("path", b.PathName)))
                Else
                    root.Add(New XElement("block", New XAttribute("name", b.Name), b.Entities.Select(AddressOf EntityXml)))
                End If
            Next
            For Each lay As Layout In db.LayoutDictionary.Items
                root.Add(New XElement("layout", New XAttribute("name", lay.LayoutName), Opt("block", lay.Block?.Name),
                    Opt("plotsettings", lay.PlotSettingsName), Opt("device", lay.PlotConfigurationName), Opt("media", lay.CanonicalMediaName)))
            Next
            For i = 0 To db.PlotSettingsDictionary.Count - 1
                Dim ps = CType(db.PlotSettingsDictionary.Items(i), PlotSettings)
                root.Add(New XElement("plotsettings", New XAttribute("name", db.PlotSettingsDictionary.Keys(i)),
                    New XAttribute("model", If(ps.ModelType, "true", "false")), Opt("device", ps.PlotConfigurationName), Opt("media", ps.CanonicalMediaName)))
            Next
            For i = 0 To db.Nod.Count - 1
                Dim item = db.Nod.Items(i)
                If item IsNot db.LayoutDictionary AndAlso item IsNot db.PlotSettingsDictionary Then root.Add(EntryXml(db.Nod.Keys(i), item))
            Next
            Try
                root.Save(fileName)
            Catch ex As System.Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Throw New AcException(ErrorStatus.CantOpenFile, "Cannot write " & fileName & ": " & ex.Message)
            End Try
        End Sub

        Private Function EntityXml(ent As Entity) As XElement
            Dim br = TryCast(ent, BlockReference)
            If br Is Nothing Then Return New XElement("entity", New XAttribute("type", ent.TypeName), New XAttribute("layer", ent.Layer))
            Return New XElement("insert", New XAttribute("block", br.Name), New XAttribute("layer", ent.Layer),
                New XAttribute("x", br.Position.X), New XAttribute("y", br.Position.Y), New XAttribute("z", br.Position.Z))
        End Function

        Private Function EntryXml(key As String, item As DBObject) As XElement
            Dim d = TryCast(item, DBDictionary)
            If d IsNot Nothing Then
                Return New XElement("dictionary", New XAttribute("name", key), d.Keys.Select(Function(k, i) EntryXml(k, d.Items(i))))
            End If
            Dim x = TryCast(item, Xrecord)
            If x Is Nothing Then Return Nothing
            Dim values = If(x.Data Is Nothing, {}, x.Data.AsArray())
            Return New XElement("xrecord", New XAttribute("name", key),
                values.Select(Function(v) New XElement("value", New XAttribute("code", v.TypeCode), Convert.ToString(v.Value, Inv))))
        End Function
    End Module
End Namespace
