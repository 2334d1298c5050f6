' Stand-in for AutoCAD's Sheet Set Manager API (ACSMCOMPONENTS24Lib), which can't be had here:
' the manager and the database, and the reading and writing of .dst files. A .dst of the stand-in
' is the UTF-8 XML of shared/design/dst-format.md with every byte stored as b Xor &H5A.

Namespace ACSMCOMPONENTS24Lib

    ''' <summary>All instances share one process-wide list of open databases.</summary>
    Public Class AcSmSheetSetMgr
        Private Shared ReadOnly openDatabases As New Dictionary(Of String, AcSmDatabase)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Starts from the template .dst when one is given, writes the file at once and opens it.
        ''' Fails when the template can't be read, the folder is missing, the file exists and
        ''' bAlwaysCreate is False, or the file is already open.
        ''' </summary>
        Public Function CreateDatabase(filename As String, templatefilename As String, bAlwaysCreate As Boolean) As AcSmDatabase
            Dim fullName As String = Path.GetFullPath(filename)
            SyncLock openDatabases
                If openDatabases.ContainsKey(fullName) Then Throw New InvalidOperationException("The sheet set is already open: " & fullName)
                If Not Directory.Exists(Path.GetDirectoryName(fullName)) Then Throw New DirectoryNotFoundException("The folder does not exist: " & Path.GetDirectoryName(fullName))
                If File.Exists(fullName) AndAlso Not bAlwaysCreate Then Throw New IOException("The file already exists: " & fullName)
                Dim db As AcSmDatabase
                If String.IsNullOrEmpty(templatefilename) Then
                    db = New AcSmDatabase
                Else
                    db = DstFile.Read(Path.GetFullPath(templatefilename))
                End If
                db.FileName = fullName
                DstFile.Write(db)
                openDatabases(fullName) = db
                Return db
            End SyncLock
        End Function

        ''' <summary>Returns the open database of that file, or reads the file.</summary>
        Public Function OpenDatabase(filename As String, bFailIfAlreadyOpen As Boolean) As AcSmDatabase
            Dim fullName As String = Path.GetFullPath(filename)
            SyncLock openDatabases
                Dim db As AcSmDatabase = Nothing
                If openDatabases.TryGetValue(fullName, db) Then
                    If bFailIfAlreadyOpen Then Throw New InvalidOperationException("The sheet set is already open: " & fullName)
                    Return db
                End If
                db = DstFile.Read(fullName)
                db.FileName = fullName
                openDatabases(fullName) = db
                Return db
            End SyncLock
        End Function

        Public Function FindOpenDatabase(filename As String) As AcSmDatabase
            Dim db As AcSmDatabase = Nothing
            SyncLock openDatabases
                openDatabases.TryGetValue(Path.GetFullPath(filename), db)
            End SyncLock
            Return db
        End Function

        ''' <summary>Forgets the database; nothing is written.</summary>
        Public Sub Close(db As AcSmDatabase)
            If db Is Nothing Then Throw New ArgumentNullException(NameOf(db))
            SyncLock openDatabases
                If openDatabases.ContainsKey(db.FileName) AndAlso openDatabases(db.FileName) Is db Then openDatabases.Remove(db.FileName)
            End SyncLock
        End Sub
    End Class

    Public Class AcSmDatabase
        Friend Id As String = NewId()
        Friend FileName As String = ""
        Friend SheetSet As New AcSmSheetSet
        Friend LockCount As Integer

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' pObject is ignored and no member of the stub checks LockCount, so components can be
        ''' changed whether the database is locked or not, unlike AutoCAD's database, which accepts
        ''' changes only while it is locked.
        ''' </summary>
        Public Sub LockDb(pObject As Object)
            LockCount += 1
        End Sub

        ''' <summary>With bCommit True the whole database is written to its file.</summary>
        Public Sub UnlockDb(pObject As Object, Optional bCommit As Boolean = True)
            If LockCount > 0 Then LockCount -= 1
            If bCommit Then DstFile.Write(Me)
        End Sub

        Public Function GetSheetSet() As AcSmSheetSet
            Return SheetSet
        End Function
    End Class

    ''' <summary>Reads and writes the .dst form of a database.</summary>
    Friend Module DstFile
        Private Const XorKey As Byte = &H5A

        Friend Sub Write(db As AcSmDatabase)
            Dim settings As New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = False}
            Using buffer As New MemoryStream
                Using w As XmlWriter = XmlWriter.Create(buffer, settings)
                    w.WriteStartDocument()
                    StartComponent(w, "AcSmDatabase", db.Id)
                    WriteSheetSet(w, db.SheetSet)
                    w.WriteEndElement()
                    w.WriteEndDocument()
                End Using
                File.WriteAllBytes(db.FileName, Substitute(buffer.ToArray()))
            End Using
        End Sub

        Friend Function Read(fileName As String) As AcSmDatabase
            Dim doc As New XmlDocument With {.PreserveWhitespace = True}
            Using buffer As New MemoryStream(Substitute(File.ReadAllBytes(fileName)))
                doc.Load(buffer)
            End Using
            Dim root As XmlElement = doc.DocumentElement
            If root.Name <> "AcSmDatabase" Then Throw New InvalidDataException("Not a sheet set file: " & fileName)
            Dim setElement As XmlElement = Child(root, "AcSmSheetSet")
            If setElement Is Nothing Then Throw New InvalidDataException("No sheet set in " & fileName)
            Dim db As New AcSmDatabase With {.Id = IdOf(root)}
            ReadSheetSet(setElement, db.SheetSet)
            Return db
        End Function

        Private Function Substitute(bytes As Byte()) As Byte()
            For i As Integer = 0 To bytes.Length - 1
                bytes(i) = bytes(i) Xor XorKey
            Next
            Return bytes
        End Function

        ' ---- writing

        Private Sub StartComponent(w As XmlWriter, elementName As String, id As String, Optional propname As String = Nothing)
            w.WriteStartElement(elementName)
            w.WriteAttributeString("ID", id)
            If propname IsNot Nothing Then w.WriteAttributeString("propname", propname)
        End Sub

        Private Sub WriteProp(w As XmlWriter, propname As String, text As String)
            w.WriteStartElement("AcSmProp")
            w.WriteAttributeString("propname", propname)
            w.WriteString(If(text, ""))
            w.WriteFullEndElement()
        End Sub

        Private Sub WriteSheetSet(w As XmlWriter, sheetSet As AcSmSheetSet)
            Dim c As SubsetContent = sheetSet.Content
            StartComponent(w, "AcSmSheetSet", c.Id)
            WriteProp(w, "Name", c.Name)
            WriteProp(w, "Desc", c.Desc)
            WriteProp(w, "ProjectName", sheetSet.ProjectName)
            WriteProp(w, "ProjectNumber", sheetSet.ProjectNumber)
            WriteProp(w, "ProjectPhase", sheetSet.ProjectPhase)
            WriteBag(w, c.Bag)
            WriteRef(w, c.NewSheetLocation, "NewSheetLocation")
            WriteRef(w, c.DefDwtLayout, "DefDwtLayout")
            WriteRef(w, sheetSet.AltPageSetups, "AltPageSetups")
            WriteRef(w, sheetSet.DefLabelBlk, "DefLabelBlk")
            StartComponent(w, "AcSmResources", sheetSet.Resources.Id)
            For Each ref In sheetSet.Resources.Items
                WriteRef(w, ref, Nothing)
            Next
            w.WriteEndElement()
            StartComponent(w, "AcSmCalloutBlocks", sheetSet.CalloutBlocks.Id)
            For Each ref In sheetSet.CalloutBlocks.Items
                WriteRef(w, ref, Nothing)
            Next
            w.WriteEndElement()
            WriteChildren(w, c)
            w.WriteEndElement()
        End Sub

        Private Sub WriteChildren(w As XmlWriter, c As SubsetContent)
            For Each component In c.Children
                If TypeOf component Is AcSmSubset Then
                    WriteSubset(w, DirectCast(component, AcSmSubset))
                Else
                    WriteSheet(w, DirectCast(component, AcSmSheet))
                End If
            Next
        End Sub

        Private Sub WriteSubset(w As XmlWriter, subset As AcSmSubset)
            Dim c As SubsetContent = subset.Content
            StartComponent(w, "AcSmSubset", c.Id)
            WriteProp(w, "Name", c.Name)
            WriteProp(w, "Desc", c.Desc)
            WriteRef(w, c.NewSheetLocation, "NewSheetLocation")
            WriteRef(w, c.DefDwtLayout, "DefDwtLayout")
            WriteBag(w, c.Bag)
            WriteChildren(w, c)
            w.WriteEndElement()
        End Sub

        Private Sub WriteSheet(w As XmlWriter, sheet As AcSmSheet)
            StartComponent(w, "AcSmSheet", sheet.Id)
            WriteProp(w, "Number", sheet.Number)
            WriteProp(w, "Title", sheet.Title)
            WriteProp(w, "Desc", sheet.Desc)
            WriteProp(w, "RevisionNumber", sheet.RevisionNumber)
            WriteProp(w, "RevisionDate", sheet.RevisionDate)
            WriteProp(w, "IssuePurpose", sheet.IssuePurpose)
            WriteProp(w, "Category", sheet.Category)
            WriteBag(w, sheet.Bag)
            WriteRef(w, sheet.Layout, "Layout")
            w.WriteEndElement()
        End Sub

        Private Sub WriteBag(w As XmlWriter, bag As AcSmCustomPropertyBag)
            StartComponent(w, "AcSmCustomPropertyBag", bag.Id)
            For i As Integer = 0 To bag.Names.Count - 1
                Dim value As AcSmCustomPropertyValue = bag.Values(i)
                StartComponent(w, "AcSmCustomPropertyValue", value.Id, bag.Names(i))
                WriteProp(w, "Value", Convert.ToString(value.Value, Globalization.CultureInfo.InvariantCulture))
                WriteProp(w, "Flags", CInt(value.Flags).ToString(Globalization.CultureInfo.InvariantCulture))
                w.WriteEndElement()
            Next
            w.WriteEndElement()
        End Sub

        ' A reference held by its owner under a role (propname) is left out when unset.
        Private Sub WriteRef(w As XmlWriter, ref As AcSmFileReference, propname As String)
            If ref Is Nothing Then Return
            StartComponent(w, ref.GetType.Name, ref.Id, propname)
            WriteProp(w, "FileName", ref.FileName)
            If ref.GetType IsNot GetType(AcSmFileReference) Then WriteProp(w, "Name", ref.Name)
            w.WriteEndElement()
        End Sub

        ' ---- reading (order of children does not matter, except that of subsets and sheets)

        Private Function IdOf(e As XmlElement) As String
            Return If(e.HasAttribute("ID"), e.GetAttribute("ID"), NewId())
        End Function

        Private Function Elements(e As XmlElement) As IEnumerable(Of XmlElement)
            Return e.ChildNodes.OfType(Of XmlElement)()
        End Function

        Private Function Child(e As XmlElement, elementName As String, Optional propname As String = Nothing) As XmlElement
            Return Elements(e).FirstOrDefault(Function(x) x.Name = elementName AndAlso (propname Is Nothing OrElse x.GetAttribute("propname") = propname))
        End Function

        Private Function Prop(e As XmlElement, propname As String) As String
            Dim p As XmlElement = Child(e, "AcSmProp", propname)
            Return If(p Is Nothing, "", p.InnerText)
        End Function

        Private Sub ReadSheetSet(e As XmlElement, sheetSet As AcSmSheetSet)
            ReadContent(e, sheetSet.Content)
            sheetSet.ProjectName = Prop(e, "ProjectName")
            sheetSet.ProjectNumber = Prop(e, "ProjectNumber")
            sheetSet.ProjectPhase = Prop(e, "ProjectPhase")
            sheetSet.AltPageSetups = ReadRef(Of AcSmAcDbLayoutReference)(Child(e, "AcSmAcDbLayoutReference", "AltPageSetups"))
            sheetSet.DefLabelBlk = ReadRef(Of AcSmAcDbBlockRecordReference)(Child(e, "AcSmAcDbBlockRecordReference", "DefLabelBlk"))
            Dim resources As XmlElement = Child(e, "AcSmResources")
            If resources IsNot Nothing Then
                sheetSet.Resources.Id = IdOf(resources)
                For Each x In Elements(resources).Where(Function(r) r.Name = "AcSmFileReference")
                    sheetSet.Resources.Items.Add(ReadRef(Of AcSmFileReference)(x))
                Next
            End If
            Dim callouts As XmlElement = Child(e, "AcSmCalloutBlocks")
            If callouts IsNot Nothing Then
                sheetSet.CalloutBlocks.Id = IdOf(callouts)
                For Each x In Elements(callouts).Where(Function(r) r.Name = "AcSmAcDbBlockRecordReference")
                    sheetSet.CalloutBlocks.Items.Add(ReadRef(Of AcSmAcDbBlockRecordReference)(x))
                Next
            End If
        End Sub

        Private Sub ReadContent(e As XmlElement, c As SubsetContent)
            c.Id = IdOf(e)
            c.Name = Prop(e, "Name")
            c.Desc = Prop(e, "Desc")
            ReadBag(Child(e, "AcSmCustomPropertyBag"), c.Bag)
            c.NewSheetLocation = ReadRef(Of AcSmFileReference)(Child(e, "AcSmFileReference", "NewSheetLocation"))
            c.DefDwtLayout = ReadRef(Of AcSmAcDbLayoutReference)(Child(e, "AcSmAcDbLayoutReference", "DefDwtLayout"))
            For Each x In Elements(e)
                If x.Name = "AcSmSubset" Then
                    Dim subset As New AcSmSubset(c.SheetSet)
                    ReadContent(x, subset.Content)
                    c.Children.Add(subset)
                ElseIf x.Name = "AcSmSheet" Then
                    c.Children.Add(ReadSheet(x))
                End If
            Next
        End Sub

        Private Function ReadSheet(e As XmlElement) As AcSmSheet
            Dim sheet As New AcSmSheet With {
                .Id = IdOf(e), .Number = Prop(e, "Number"), .Title = Prop(e, "Title"), .Desc = Prop(e, "Desc"),
                .RevisionNumber = Prop(e, "RevisionNumber"), .RevisionDate = Prop(e, "RevisionDate"),
                .IssuePurpose = Prop(e, "IssuePurpose"), .Category = Prop(e, "Category"),
                .Layout = ReadRef(Of AcSmAcDbLayoutReference)(Child(e, "AcSmAcDbLayoutReference", "Layout"))}
            ReadBag(Child(e, "AcSmCustomPropertyBag"), sheet.Bag)
            Return sheet
        End Function

        Private Sub ReadBag(e As XmlElement, bag As AcSmCustomPropertyBag)
            If e Is Nothing Then Return
            bag.Id = IdOf(e)
            For Each x In Elements(e).Where(Function(v) v.Name = "AcSmCustomPropertyValue")
                Dim flags As Integer
                Integer.TryParse(Prop(x, "Flags"), flags)
                bag.SetProperty(x.GetAttribute("propname"), New AcSmCustomPropertyValue With {.Id = IdOf(x), .Value = Prop(x, "Value"), .Flags = CType(flags, PropertyFlags)})
            Next
        End Sub

        Private Function ReadRef(Of T As {AcSmFileReference, New})(e As XmlElement) As T
            If e Is Nothing Then Return Nothing
            Return New T With {.Id = IdOf(e), .FileName = Prop(e, "FileName"), .Name = Prop(e, "Name")}
        End Function
    End Module

End Namespace
