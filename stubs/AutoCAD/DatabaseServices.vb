' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices namespace (AutoCAD can't be had here):
' drawings held in memory (tables, blocks, layouts, plot settings, named objects dictionary),
' read from and saved to the stand-in's own XML drawing files (DrawingFile.vb).
' Objects live in their database and are reached through ObjectIds, which are handles to them.
' Transactions only track what is open: Commit, Abort and Dispose do not roll anything back,
' and disposing an object that is in a database leaves it there.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports AcException = Autodesk.AutoCAD.Runtime.Exception

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndWriteNoShare = 1
        OpenForReadAndReadShare = 2
        OpenForReadAndAllShare = 3
    End Enum

    Public Enum DwgVersion As Integer
        AC1015 = 23
        AC1800 = 25
        AC1021 = 27
        AC1024 = 29
        AC1027 = 31
        AC1032 = 33
        Current = AC1032
    End Enum

    Public Enum DuplicateRecordCloning
        Ignore = 1
    End Enum

    ''' <summary>A handle to an object living in a database.</summary>
    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId(Nothing)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.Database IsNot Nothing
            End Get
        End Property
''' <summary>Opens the object through its database's top transaction.</summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            If Not IsValid Then Throw New AcException(ErrorStatus.NullObjectId)
            Dim tr As Transaction = Obj.Database.TransactionManager.TopTransaction
            If tr Is Nothing Then Throw New AcException(ErrorStatus.NotOpenForRead, "No active transaction")
            Return tr.GetObject(Me, mode)
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    ''' <summary>Records which source object each clone came from.</summary>
    Public Class IdMapping
        Friend ReadOnly Pairs As New Dictionary(Of DBObject, DBObject)
    End Class

    Public MustInherit Class DBObject
        Implements IDisposable
        Public ReadOnly Property Database As Database
        Public ReadOnly Property IsWriteEnabled As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(_Database Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Public Sub UpgradeOpen()
            _IsWriteEnabled = True
        End Sub
        Friend Sub SetOpenMode(mode As OpenMode)
            _IsWriteEnabled = (mode = OpenMode.ForWrite)
        End Sub

        ''' <summary>Puts the object (and what it holds) into a database.</summary>
        Friend Overridable Sub SetDatabase(db As Database)
            _Database = db
        End Sub

        ''' <summary>Does nothing: an object in a database stays there.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
        Friend Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
    End Structure

    ''' <summary>Named entries in insertion order; keys ignore case.</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)
        Friend ReadOnly Keys As New List(Of String)
        Friend ReadOnly Items As New List(Of DBObject)

        Private Function IndexOf(key As String) As Integer
            Return Keys.FindIndex(Function(k) String.Equals(k, key, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Keys.Count
            End Get
        End Property

        Public Function Contains(key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function

        ''' <summary>Throws when the key is absent.</summary>
        Public Function GetAt(key As String) As ObjectId
            Dim i As Integer = IndexOf(key)
            If i < 0 Then Throw New AcException(ErrorStatus.KeyNotFound, "Key not found: " & key)
            Return Items(i).ObjectId
        End Function

        ''' <summary>Adds the object under the key, replacing an entry of that key.</summary>
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            Dim i As Integer = IndexOf(key)
            If i < 0 Then
                Keys.Add(key)
                Items.Add(value)
            Else
                Items(i) = value
            End If
            If Database IsNot Nothing Then value.SetDatabase(Database)
            Return value.ObjectId
        End Function

        Friend Function Find(key As String) As DBObject
            Dim i As Integer = IndexOf(key)
            Return If(i < 0, Nothing, Items(i))
        End Function

        Friend Sub Rename(item As DBObject, newKey As String)
            Dim i As Integer = Items.IndexOf(item)
            If i >= 0 Then Keys(i) = newKey
        End Sub

        Friend Overrides Sub SetDatabase(db As Database)
            MyBase.SetDatabase(db)
            For Each item In Items
                item.SetDatabase(db)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Return Keys.Select(Function(k, i) New DBDictionaryEntry(k, Items(i).ObjectId)).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Implements IDisposable
        Private ReadOnly values As TypedValue()
        Public Sub New(ParamArray values As TypedValue())
            Me.values = If(values, {})
        End Sub
        Public Function AsArray() As TypedValue()
            Return CType(values.Clone(), TypedValue())
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Xrecord
        Inherits DBObject
        Public Property Data As ResultBuffer
    End Class

    ''' <summary>A named page setup (and the plot settings part of each layout).</summary>
    Public Class PlotSettings
        Inherits DBObject
        Private _name As String = ""
        Public ReadOnly Property ModelType As Boolean
        Public ReadOnly Property PlotConfigurationName As String = ""
        Public ReadOnly Property CanonicalMediaName As String = ""

        Public Sub New(modelType As Boolean)
            Me.ModelType = modelType
        End Sub

        Public Property PlotSettingsName As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = If(value, "")
            End Set
        End Property

        Public Sub AddToPlotSettingsDictionary(db As Database)
            db.PlotSettingsDictionary.SetAt(PlotSettingsName, Me)
        End Sub

        ''' <summary>Copies the plot settings (page setup name, device, paper).</summary>
        Public Sub CopyFrom(other As PlotSettings)
            _name = other._name
            SetDevice(other.PlotConfigurationName, other.CanonicalMediaName)
        End Sub

        Friend Sub SetDevice(device As String, media As String)
            _PlotConfigurationName = If(device, "")
            _CanonicalMediaName = If(media, "")
        End Sub
    End Class

    Public Class Layout
        Inherits PlotSettings
        Private _layoutName As String = ""
        Friend Block As BlockTableRecord

        Public Sub New()
            MyBase.New(False)
        End Sub
        Friend Sub New(modelType As Boolean)
            MyBase.New(modelType)
        End Sub

        ''' <summary>Renaming a layout in a database renames its layout dictionary entry.</summary>
        Public Property LayoutName As String
            Get
                Return _layoutName
            End Get
            Set(value As String)
                _layoutName = value
                If Database IsNot Nothing Then Database.LayoutDictionary.Rename(Me, value)
            End Set
        End Property

        Public ReadOnly Property BlockTableRecordId As ObjectId
            Get
                Return If(Block Is Nothing, ObjectId.Null, Block.ObjectId)
            End Get
        End Property

        Public Sub AddToLayoutDictionary(db As Database, blockTableRecordId As ObjectId)
            If db.LayoutDictionary.Contains(LayoutName) Then Throw New AcException(ErrorStatus.DuplicateKey, "Layout exists: " & LayoutName)
            Block = CType(blockTableRecordId.Obj, BlockTableRecord)
            db.LayoutDictionary.SetAt(LayoutName, Me)
        End Sub
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String = ""
    End Class

    ''' <summary>Records by name (ignoring case), in the order they were added.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend ReadOnly Records As New List(Of SymbolTableRecord)

        Friend Function Find(name As String) As SymbolTableRecord
            Return Records.Find(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim r = Find(name)
                If r Is Nothing Then Throw New AcException(ErrorStatus.KeyNotFound, "Not found: " & name)
                Return r.ObjectId
            End Get
        End Property

        ''' <summary>Adds the record; a taken "*Paper_Space..." name gets the next free number.</summary>
        Public Function Add(record As SymbolTableRecord) As ObjectId
            If Has(record.Name) Then
                If Not record.Name.StartsWith(BlockTableRecord.PaperSpace, StringComparison.OrdinalIgnoreCase) Then
                    Throw New AcException(ErrorStatus.DuplicateKey, "Duplicate name: " & record.Name)
                End If
                Dim n As Integer = 0
                Do While Has(BlockTableRecord.PaperSpace & n)
                    n += 1
                Loop
                record.Name = BlockTableRecord.PaperSpace & n
            End If
            Records.Add(record)
            If Database IsNot Nothing Then record.SetDatabase(Database)
            Return record.ObjectId
        End Function

        Friend Overrides Sub SetDatabase(db As Database)
            MyBase.SetDatabase(db)
            For Each r In Records
                r.SetDatabase(db)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Select(Function(r) r.ObjectId).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
    End Class

    ''' <summary>A block: its entities, or for an xref the path of the drawing it refers to.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Shared ReadOnly Property ModelSpace As String = "*Model_Space"
        Public Shared ReadOnly Property PaperSpace As String = "*Paper_Space"
        Friend ReadOnly Entities As New List(Of Entity)
        Public Property PathName As String = ""

        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return PathName <> ""
            End Get
        End Property

        Public Function AppendEntity(entity As Entity) As ObjectId
            Entities.Add(entity)
            If Database IsNot Nothing Then entity.SetDatabase(Database)
            Return entity.ObjectId
        End Function

        Friend Overrides Sub SetDatabase(db As Database)
            MyBase.SetDatabase(db)
            For Each e In Entities
                e.SetDatabase(db)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Select(Function(e) e.ObjectId).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A drawn object: a type (e.g. "Line") on a layer. Block references derive from it.</summary>
    Public Class Entity
        Inherits DBObject
        Friend ReadOnly TypeName As String
        Public Property Layer As String = "0"

        Friend Sub New(typeName As String)
            Me.TypeName = typeName
        End Sub

        Public Property LayerId As ObjectId
            Get
                Dim rec = If(Database Is Nothing, Nothing, Database.Layers.Find(Layer))
                Return If(rec Is Nothing, ObjectId.Null, rec.ObjectId)
            End Get
            Set(value As ObjectId)
                Dim rec = TryCast(value.Obj, LayerTableRecord)
                If rec Is Nothing Then Throw New AcException(ErrorStatus.NullObjectId, "Not a layer")
                Layer = rec.Name
            End Set
        End Property

        ''' <summary>A copy for the target database, whose layer is created there when missing.</summary>
        Friend Overridable Function CloneFor(target As Database) As Entity
            Dim copy As New Entity(TypeName)
            copy.Layer = Layer
            target.EnsureLayer(Layer)
            Return copy
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Friend Block As BlockTableRecord

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            MyBase.New("BlockReference")
            Me.Position = position
            Block = TryCast(blockTableRecord.Obj, BlockTableRecord)
            If Block Is Nothing Then Throw New AcException(ErrorStatus.NullObjectId, "Not a block")
        End Sub

        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return Block.ObjectId
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return Block.Name
            End Get
        End Property

        ''' <summary>Across databases, the block comes along unless the target has one of its name.</summary>
        Friend Overrides Function CloneFor(target As Database) As Entity
            target.EnsureLayer(Layer)
            Dim copy As New BlockReference(Position, target.ImportBlock(Block).ObjectId)
            copy.Layer = Layer
            Return copy
        End Function
    End Class

    Public Class TransactionManager
        Friend ReadOnly Open As New List(Of Transaction)
        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(Me)
            Open.Add(tr)
            Return tr
        End Function
        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return Open.LastOrDefault()
            End Get
        End Property
    End Class

    ''' <summary>Opens objects; nothing is rolled back by Abort or Dispose.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly manager As TransactionManager
        Friend Sub New(manager As TransactionManager)
            Me.manager = manager
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If Not id.IsValid Then Throw New AcException(ErrorStatus.NullObjectId)
            id.Obj.SetOpenMode(mode)
            Return id.Obj
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return GetObject(id, mode)
        End Function

        ''' <summary>
        ''' Does nothing here, so an object added to a block, table or dictionary stays in the
        ''' database whatever happens to the transaction, unlike AutoCAD, where an object registered
        ''' this way is removed again when the transaction is aborted.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub
        Public Sub Commit()
            manager.Open.Remove(Me)
        End Sub
        ''' <summary>
        ''' Only takes the transaction off the open list, so every change made through it stays,
        ''' unlike AutoCAD, whose Abort undoes the changes made in the transaction.
        ''' </summary>
        Public Sub Abort()
            manager.Open.Remove(Me)
        End Sub
        ''' <summary>
        ''' Changes stay even when Commit was never called, unlike AutoCAD, where disposing a
        ''' transaction that was not committed aborts it and undoes its changes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            manager.Open.Remove(Me)
        End Sub
    End Class

    ''' <summary>A drawing in memory. New(True, ...) builds layer 0, Model and Layout1 with their
    ''' blocks; New(False, ...) an empty drawing to ReadDwgFile into.</summary>
    Public NotInheritable Class Database
        Implements IDisposable
        Friend Nod As DBDictionary
        Friend LayoutDictionary As DBDictionary
        Friend PlotSettingsDictionary As DBDictionary
        Friend Blocks As BlockTable
        Friend Layers As LayerTable
        Public ReadOnly Property TransactionManager As New TransactionManager
        Public ReadOnly Property Filename As String = ""
        Public ReadOnly Property OriginalFileVersion As DwgVersion = DwgVersion.Current

        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            Clear()
            If buildDefaultDrawing Then
                EnsureLayer("0")
                AddLayout("Model", AddBlock(BlockTableRecord.ModelSpace), True)
                AddLayout("Layout1", AddBlock(BlockTableRecord.PaperSpace), False)
            End If
        End Sub

        Friend Sub Clear()
            Nod = New DBDictionary : Blocks = New BlockTable : Layers = New LayerTable
            LayoutDictionary = New DBDictionary : PlotSettingsDictionary = New DBDictionary
            Nod.SetAt("ACAD_LAYOUT", LayoutDictionary)
            Nod.SetAt("ACAD_PLOTSETTINGS", PlotSettingsDictionary)
            For Each o As DBObject In {Nod, Blocks, Layers}
                o.SetDatabase(Me)
            Next
        End Sub

        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return Nod.ObjectId
            End Get
        End Property
        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return LayoutDictionary.ObjectId
            End Get
        End Property
        Public ReadOnly Property PlotSettingsDictionaryId As ObjectId
            Get
                Return PlotSettingsDictionary.ObjectId
            End Get
        End Property
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return Blocks.ObjectId
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return Layers.ObjectId
            End Get
        End Property

        Friend Sub EnsureLayer(name As String)
            If Not Layers.Has(name) Then Layers.Add(New LayerTableRecord With {.Name = name})
        End Sub

        Friend Function AddBlock(name As String) As BlockTableRecord
            Dim btr As New BlockTableRecord With {.Name = name}
            Blocks.Add(btr)
            Return btr
        End Function

        Friend Function AddLayout(name As String, btr As BlockTableRecord, modelType As Boolean) As Layout
            Dim lay As New Layout(modelType)
            lay.LayoutName = name
            lay.AddToLayoutDictionary(Me, btr.ObjectId)
            Return lay
        End Function

        ''' <summary>The target's block of the same name, or a copy of the source block made here.</summary>
        Friend Function ImportBlock(source As BlockTableRecord) As BlockTableRecord
            If source.Database Is Me Then Return source
            Dim existing = TryCast(Blocks.Find(source.Name), BlockTableRecord)
            If existing IsNot Nothing Then Return existing
            Dim copy As New BlockTableRecord With {.Name = source.Name, .PathName = source.PathName}
            Blocks.Add(copy)
            For Each e In source.Entities
                copy.AppendEntity(e.CloneFor(Me))
            Next
            Return copy
        End Function

        Private Sub CloneInto(ids As ObjectIdCollection, ownerId As ObjectId, mapping As IdMapping)
            Dim owner = TryCast(ownerId.Obj, BlockTableRecord)
            If owner Is Nothing OrElse owner.Database Is Nothing Then Throw New AcException(ErrorStatus.InvalidInput, "The owner must be a block in a database")
            For Each id As ObjectId In ids
                Dim ent = TryCast(id.Obj, Entity)
                ' Ids of objects that are not entities, such as dictionaries or records, are
                ' skipped without error, unlike AutoCAD, which clones any database object in the
                ' list.
                If ent Is Nothing Then Continue For
                If ent.Database IsNot Me Then Throw New AcException(ErrorStatus.WrongDatabase)
                Dim copy As Entity = ent.CloneFor(owner.Database)
                owner.AppendEntity(copy)
                If mapping IsNot Nothing Then mapping.Pairs(ent) = copy
            Next
        End Sub

        ''' <summary>Copies the entities into the owner block, in this database.</summary>
        Public Sub DeepCloneObjects(identifiers As ObjectIdCollection, owner As ObjectId, idMap As IdMapping, deferTranslation As Boolean)
            ' deferTranslation is ignored, and the owner block is not checked to be in this
            ' database, so the copies can land in another drawing. In AutoCAD, DeepCloneObjects
            ' copies only within one database.
            CloneInto(identifiers, owner, idMap)
        End Sub

        ''' <summary>Copies the entities into the owner block of another database, with the layers and
        ''' blocks they use; records the target already has are kept (Ignore).</summary>
        Public Sub WblockCloneObjects(identifiers As ObjectIdCollection, owner As ObjectId, idMap As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            ' cloning and deferTranslation are ignored: a block the target already has is always
            ' kept, as with Ignore, whatever value is passed. AutoCAD honours the other
            ' DuplicateRecordCloning values, such as Replace.
            CloneInto(identifiers, owner, idMap)
        End Sub

        ''' <summary>Adds an xref block (not resolved); Null when the name is a block that is not this xref.</summary>
        Public Function AttachXref(fileName As String, blockName As String) As ObjectId
            Dim existing = TryCast(Blocks.Find(blockName), BlockTableRecord)
            If existing IsNot Nothing Then
                Return If(existing.IsFromExternalReference, existing.ObjectId, ObjectId.Null)
            End If
            If String.IsNullOrEmpty(fileName) OrElse String.IsNullOrEmpty(blockName) Then Return ObjectId.Null
            Dim btr As New BlockTableRecord With {.Name = blockName, .PathName = fileName}
            Return Blocks.Add(btr)
        End Function

        ''' <summary>Reads the whole drawing file into memory (the file is not held afterwards).</summary>
        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            fileName = OnDisk(fileName)
            DrawingFile.Read(Me, fileName)
            _Filename = fileName
        End Sub

        ' AutoCAD runs on Windows, where file names are compared without regard to case: each
        ' part of the path is matched so against this machine's file system.
        Private Shared Function OnDisk(fileName As String) As String
            Dim parts As String() = IO.Path.GetFullPath(fileName.Replace("\"c, IO.Path.DirectorySeparatorChar)).Split(IO.Path.DirectorySeparatorChar)
            Dim found As String = parts(0) & IO.Path.DirectorySeparatorChar
            For Each part As String In parts.Skip(1)
                Dim entry As String = Nothing
                If IO.Directory.Exists(found) Then entry = IO.Directory.GetFileSystemEntries(found).FirstOrDefault(Function(e) String.Equals(IO.Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase))
                found = If(entry, IO.Path.Combine(found, part))
            Next
            Return found
        End Function

        Friend Sub SetOriginalVersion(version As DwgVersion)
            _OriginalFileVersion = version
        End Sub

        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        Public Sub SaveAs(fileName As String, version As DwgVersion)
            DrawingFile.Write(Me, fileName, version)
            _Filename = IO.Path.GetFullPath(fileName)
        End Sub

        Public Function GetSupportedSaveVersions() As DwgVersion()
            Return {DwgVersion.AC1015, DwgVersion.AC1800, DwgVersion.AC1021, DwgVersion.AC1024, DwgVersion.AC1027, DwgVersion.AC1032}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Shared Operator =(a As Database, b As Database) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As Database, b As Database) As Boolean
            Return a IsNot b
        End Operator
    End Class
End Namespace
