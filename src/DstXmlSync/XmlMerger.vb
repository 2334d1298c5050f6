' Merges several DST files into one source DST file by way of their XML form. ConvertDstFiles
' converts each file to XML next to it and loads the source XML once. It merges every other file
' into that one in-memory document through MergeDocument, saves the result, backs up the source
' DST and converts the XML back over it. MergeDocument resets shared lists (names to merge, target
' IDs, identifier nodes) that MergeNodes, InsertNode, RenameDuplicateIds and RenameReferences all
' read, so those helpers depend on MergeDocument having run first, and the state belongs to one
' merge at a time.
Imports System.IO
Imports System.Xml

Namespace DstXmlSync
Friend Class XmlMerger

    ''' <summary>
    ''' IDs of every node in the target tree, plus IDs that RenameDuplicateIds creates. Nodes
    ''' without the ID attribute add ReadOrSetAttribute's fallback value, and duplicates are kept.
    ''' </summary>
    Private Shared existingIds As List(Of String)
    ''' <summary>
    ''' Names of nodes that are matched but not merged into; an entry may also be a parent name and
    ''' child name joined by a separator, as built in SelectMergeableChildren.
    ''' </summary>
    Private Shared mergeLeafNames As List(Of String)
    Private Shared mergeRecursiveNames As List(Of String)
    Private Shared listNodeNames As List(Of String)

    Private Shared referencedIdNames As List(Of String)
    Private Shared idPairs As List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' Identifier nodes from the other document and from copies inserted into the target;
    ''' RenameReferences rewrites references only inside these.
    ''' </summary>
    Private Shared identifierNodes As List(Of XmlNode)


    ''' <summary>
    ''' Returns False if a conversion, the save or the conversion back fails; then a prefix naming
    ''' the failure goes in front of messages. A failed merge of one other file is only recorded in
    ''' messages, and the loop goes on to the next file.
    ''' </summary>
    Public Shared Function ConvertDstFiles(ByVal sourceFile As String, ByVal otherFiles() As String, Optional ByRef messages As String = "") As Boolean
        Dim otherXml As String
        Dim status As String = Strings.StringTable.GetString14()
        ' Replaces the last three characters of the path with a suffix, so "C:\sets\a.dst" keeps
        ' "C:\sets\a." before the suffix is added; a path shorter than three characters throws.
        Dim sourceXml As String = sourceFile.Substring(0, sourceFile.Length - 3) + Strings.StringTable.GetString25()
        ' Remembered so the XML file is deleted at the end only if this run created it.
        Dim sourceXmlExisted = FileIO.FileSystem.FileExists(sourceXml)
        If Not SheetSetVBDotNet.DSTvsXML.ConvertDST(sourceFile, messages, False) Then Return False
        Dim sourceDoc As New XmlDocument
        ' This one document collects the merges of all other files in turn.
        sourceDoc.Load(sourceXml)

        Dim otherXmlExisted As Boolean
        For Each otherFile As String In otherFiles
            otherXml = otherFile.Substring(0, otherFile.Length - 3) + Strings.StringTable.GetString25()
            otherXmlExisted = FileIO.FileSystem.FileExists(otherXml)
            If Not SheetSetVBDotNet.DSTvsXML.ConvertDST(otherFile, messages, False) Then Return False

            Try
                ' MergeDocument never writes to its ByRef argument, so this status stays in place
                ' when the merge succeeds.
                status = Strings.StringTable.GetString39()
                MergeDocument(sourceDoc, otherXml, status)
            Catch ex As Exception
                ' Changes MergeDocument made to sourceDoc before the exception stay in the
                ' document and are saved with the rest.
                status = Strings.StringTable.GetString40() + ex.Message
                messages &= Strings.StringTable.GetString18() & status
            End Try

            Try
                ' Only XML that the conversion just created is removed; a failed delete is
                ' ignored.
                If Not otherXmlExisted Then FileIO.FileSystem.DeleteFile(otherXml)
            Catch ex As Exception

            End Try

            messages &= Strings.StringTable.GetString41() & FileIO.FileSystem.GetName(otherFile) & Strings.StringTable.GetString42() & status & Strings.StringTable.GetString43()
        Next

        '  Save it
        Try
            Dim settings As New XmlWriterSettings
            settings.Indent = False
            settings.OmitXmlDeclaration = True
            settings.NewLineOnAttributes = False


            ' Overwrites the source XML, which XMLtoDST reads below.
            Using writer As XmlWriter = XmlWriter.Create(sourceXml, settings)
                sourceDoc.Save(writer)
            End Using
        Catch ex As Exception
            ' Returning here happens before the backup and before the source DST is overwritten,
            ' so the DST file is left as it was.
            messages = Strings.StringTable.GetString44() & FileIO.FileSystem.GetName(sourceXml) & Strings.StringTable.GetString45() & messages
            Return False
        End Try

        ' The suffix is added after the whole file name, extension included.
        Dim backupFile As String = sourceFile & Strings.StringTable.GetString46()

        Try
            ' An existing backup is replaced. A failed copy only changes the status, and the
            ' source DST is still overwritten below.
            Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(sourceFile, backupFile, True)
            status = Strings.StringTable.GetString47() & FileIO.FileSystem.GetName(backupFile)
        Catch ex As Exception
            status = Strings.StringTable.GetString48() & FileIO.FileSystem.GetName(backupFile)
        End Try
        messages &= Strings.StringTable.GetString49() & status & Strings.StringTable.GetString43()

        Dim result As String
        Try
            result = SheetSetVBDotNet.DSTvsXML.XMLtoDST(sourceXml, sourceFile)
            ' The code treats the fallback string as success and any other result as error text.
            If Not result = Strings.StringTable.GetString14() Then
                messages = Strings.StringTable.GetString50() & result & Strings.StringTable.GetString45() & messages
                Return False
            End If
        Catch ex As Exception
            messages = Strings.StringTable.GetString51() & messages
            Return False
        End Try

        Try
            If Not sourceXmlExisted Then
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(sourceXml)
            End If
        Catch ex As Exception

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Selects property nodes with one XPath and returns the inner text of the first one whose
    ''' whole markup fits the Like pattern built from propertyName. It returns the fallback string
    ''' when none fits, so two nodes that both lack the property compare equal.
    ''' </summary>
    Private Shared Function FindPropertyText(ByVal node As XmlNode, Optional ByVal propertyName As String = "Name") As String
        Dim properties As XmlNodeList = node.SelectNodes(Strings.StringTable.GetString52())
        If properties Is Nothing Then Return Nothing
        For Each prop As XmlNode In properties
            ' Characters in propertyName that are Like wildcards also act as wildcards here.
            If prop.OuterXml Like String.Format(Strings.StringTable.GetString53(), propertyName) Then Return prop.InnerText
        Next

        Return Strings.StringTable.GetString14()

    End Function

    Public Shared Function ReadDefaultAttribute(ByVal node As XmlNode) As String
        Return ReadOrSetAttribute(node, Strings.StringTable.GetString54(), Nothing)
    End Function

    ''' <summary>
    ''' Returns the attribute's old value and writes newValue only when it is not Nothing. VB
    ''' compares Nothing as an empty string here, so an empty newValue is never written either. A
    ''' missing attribute makes .Value throw, which is caught, and the fallback string is returned.
    ''' </summary>
    Public Shared Function ReadOrSetAttribute(ByVal node As XmlNode, ByVal attributeName As String, Optional ByVal newValue As String = Nothing) As String

        If node.Attributes IsNot Nothing Then
            Try
                Dim attribute As XmlAttribute = node.Attributes(attributeName)
                Dim oldValue As String = attribute.Value
                If newValue <> Nothing Then attribute.Value = newValue
                Return oldValue
            Catch
            End Try
        End If
        Return Strings.StringTable.GetString14()
    End Function

    ''' <summary>
    ''' Every call in this file passes the ID attribute name explicitly instead of using the "ID"
    ''' default.
    ''' </summary>
    Public Shared Function ReadOrSetIdAttribute(ByVal node As XmlNode, Optional ByVal attributeName As String = "ID", Optional ByVal newValue As String = Nothing) As String
        Return ReadOrSetAttribute(node, attributeName, newValue)
    End Function

    ''' <summary>
    ''' Both property texts must be equal for a match. The comparison is case-sensitive, unlike the
    ''' lowercase comparisons in NodesMatch.
    ''' </summary>
    Private Shared Function AttributesMatch(ByVal first As XmlNode, ByVal second As XmlNode) As Boolean

        Dim firstValue, secondValue As String
        firstValue = FindPropertyText(first, Strings.StringTable.GetString55())
        secondValue = FindPropertyText(second, Strings.StringTable.GetString55())
        If firstValue <> secondValue Then Return False

        firstValue = FindPropertyText(first, Strings.StringTable.GetString56())
        secondValue = FindPropertyText(second, Strings.StringTable.GetString56())
        If firstValue <> secondValue Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Always returns True when it finishes; exceptions reach ConvertDstFiles, which records them
    ''' for this file. The shared lists are rebuilt on every call, so each other file merges with
    ''' fresh state.
    ''' </summary>
    Private Shared Function MergeDocument(ByVal targetDoc As XmlDocument, ByVal otherXmlPath As String, Optional ByRef messages As String = "") As Boolean

        Dim otherDoc As XmlDocument = New XmlDocument
        otherDoc.Load(otherXmlPath)

        referencedIdNames = New List(Of String)({Strings.StringTable.GetString57(), Strings.StringTable.GetString58()})
        mergeRecursiveNames = New List(Of String)({Strings.StringTable.GetString59(), Strings.StringTable.GetString60(), Strings.StringTable.GetString61(), Strings.StringTable.GetString62(), Strings.StringTable.GetString63(), Strings.StringTable.GetString57(), Strings.StringTable.GetString64()})
        mergeLeafNames = New List(Of String)({Strings.StringTable.GetString65(), Strings.StringTable.GetString58(), Strings.StringTable.GetString66(), Strings.StringTable.GetString67(), Strings.StringTable.GetString68()})
        listNodeNames = New List(Of String)({Strings.StringTable.GetString69(), Strings.StringTable.GetString70(), Strings.StringTable.GetString71(), Strings.StringTable.GetString72()})
        Dim targetRoot As XmlNode = targetDoc.DocumentElement.SelectSingleNode(Strings.StringTable.GetString73())
        Dim otherRoot As XmlNode = otherDoc.DocumentElement.SelectSingleNode(Strings.StringTable.GetString73())

        identifierNodes = New List(Of XmlNode)
        ' Only these nodes, and their copies that InsertNode adds, are searched by RenameReferences,
        ' so reference renames change the other document and what was inserted from it.
        CollectIdentifierNodes(otherRoot)
        existingIds = New List(Of String)
        ' Target IDs are recorded once, before merging, so nodes later matched or inserted are
        ' checked against this snapshot plus new IDs.
        RecordIds(targetRoot)

        MergeNodes(targetRoot, otherRoot)

        Return True
    End Function

    ''' <summary>
    ''' Tests only the children of node, not node itself. An identifier node is collected and not
    ''' searched further; any other child is searched recursively.
    ''' </summary>
    Public Shared Sub CollectIdentifierNodes(ByVal node As XmlNode)


        Try

            For Each child As XmlNode In node.ChildNodes
                If child.Name = Strings.StringTable.GetString75() Then identifierNodes.Add(child) Else CollectIdentifierNodes(child)
            Next

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' In each collected identifier node, only the first property whose attribute lowercases to the
    ''' key string is examined. If its text equals oldId it becomes newId, so with oldId "12" and
    ''' newId "7", text "12" becomes "7" and text "13" is left. The text comparison is
    ''' case-sensitive.
    ''' </summary>
    Public Shared Sub RenameReferences(ByVal newId As String, ByVal oldId As String)
        Try
            For Each identifierNode As XmlNode In identifierNodes
                Dim properties As XmlNodeList = identifierNode.SelectNodes(Strings.StringTable.GetString52())
                For Each prop As XmlNode In properties
                    If ReadOrSetAttribute(prop, Strings.StringTable.GetString54(), Nothing).ToLower = Strings.StringTable.GetString76() Then
                        If prop.InnerText <> oldId Then Exit For
                        prop.InnerText = newId
                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Child nodes not accepted here take no part in the merge: they are neither matched nor copied
    ''' from the other document. The list keeps document order.
    ''' </summary>
    Public Shared Function SelectMergeableChildren(ByVal node As XmlNode) As List(Of XmlNode)

        Try
            Dim children As New List(Of XmlNode)
            For Each child As XmlNode In node.ChildNodes
                If mergeRecursiveNames.Contains(child.Name) Then
                    children.Add(child)
                ElseIf mergeLeafNames.Contains(child.Name) Then
                    children.Add(child)
                ElseIf mergeLeafNames.Contains(child.ParentNode.Name & Strings.StringTable.GetString77() & child.Name) Then
                    children.Add(child)
                End If
            Next
            Return children
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Visits every node in the subtree, text nodes included, and records each ID or the fallback
    ''' value.
    ''' </summary>
    Public Shared Sub RecordIds(ByVal node As XmlNode)

        Try
            Dim id As String = ReadOrSetIdAttribute(node, Strings.StringTable.GetString74(), Nothing)
            existingIds.Add(id)

            For Each child As XmlNode In node.ChildNodes
                RecordIds(child)
            Next
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Each mergeable child of the other node is paired with the first still-unclaimed target child
    ''' that NodesMatch accepts. If the other node has matching children X1 and X2 and the target
    ''' has one X, then X1 claims X and X2 is inserted as new.
    ''' </summary>
    Private Shared Sub MergeNodes(ByVal targetNode As XmlNode, ByVal otherNode As XmlNode)


        Dim targetChildren As List(Of XmlNode) = SelectMergeableChildren(targetNode)
        Dim otherChildren As List(Of XmlNode) = SelectMergeableChildren(otherNode)


        For Each otherChild As XmlNode In otherChildren

            Dim matched As XmlNode = Nothing
            For Each candidate As XmlNode In targetChildren
                If NodesMatch(candidate, otherChild) Then
                    matched = candidate

                    Dim targetId As String = ReadOrSetIdAttribute(candidate, Strings.StringTable.GetString74(), Nothing)
                    Dim otherId As String = ReadOrSetIdAttribute(otherChild, Strings.StringTable.GetString74(), Nothing)
                    ' With target ID "7" and other ID "12", references to "12" become "7", so
                    ' nodes inserted later from the other document point at the target's node.
                    If targetId <> otherId Then
                        RenameReferences(targetId, otherId)
                    End If

                    ' Leaf-name matches stop here: the target's version is kept and the other
                    ' node's contents are dropped.
                    If mergeRecursiveNames.Contains(candidate.Name) Then
                        MergeNodes(candidate, otherChild)
                    End If

                    Exit For
                End If
            Next

            If matched Is Nothing Then
                InsertNode(targetNode, otherChild)
            Else
                ' Removing the claimed child stops a second child of the other node from merging
                ' into the same target child.
                targetChildren.Remove(matched)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Walks the node and its descendants. An ID already in existingIds gets a new unique ID, and
    ''' references to the old one are rewritten. An ID not yet present is left unchanged and is not
    ''' added to existingIds.
    ''' </summary>
    Public Shared Sub RenameDuplicateIds(ByVal node As XmlNode)

        Try
            Dim oldId As String = ReadOrSetIdAttribute(node, Strings.StringTable.GetString74(), Nothing)

            If oldId <> Strings.StringTable.GetString14() AndAlso existingIds.Contains(oldId) Then
                Dim newId As String = Strings.StringTable.GetString78() & Guid.NewGuid.ToString
                ReadOrSetIdAttribute(node, Strings.StringTable.GetString74(), newId)
                RenameReferences(newId, oldId)

                existingIds.Add(newId)
            End If


            For Each child As XmlNode In node.ChildNodes
                RenameDuplicateIds(child)
            Next
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Order matters: duplicate IDs are renamed in the other document, the subtree is then
    ''' deep-copied into the target document, and the copy's identifier nodes are collected.
    ''' </summary>
    Public Shared Sub InsertNode(ByVal parentNode As XmlNode, ByVal newNode As XmlNode)

        Try
            ' Renames must run on the other document's node before ImportNode. The imported node
            ' is a deep copy and would not see later changes, so its references are collected for
            ' the renames of later matches.
            RenameDuplicateIds(newNode)
            newNode = parentNode.OwnerDocument.ImportNode(newNode, True)
            CollectIdentifierNodes(newNode)

            ' Nodes with this name go after the first node found by one XPath, else after the
            ' first found by a second XPath, else after the first child, else at the end when the
            ' parent has no children. Other nodes are always appended.
            If newNode.Name = Strings.StringTable.GetString60() Then
                Dim anchor As XmlNode = parentNode.SelectSingleNode(Strings.StringTable.GetString61())
                If anchor Is Nothing Then anchor = parentNode.SelectSingleNode(Strings.StringTable.GetString70())
                If anchor Is Nothing Then

                    Try
                        ' XmlNodeList returns Nothing for an index past the end, so a parent
                        ' without children leaves anchor empty and the node is appended.
                        anchor = parentNode.ChildNodes(0)
                    Catch
                    End Try
                End If

                If anchor Is Nothing Then
                    parentNode.AppendChild(newNode)
                Else
                    parentNode.InsertAfter(newNode, anchor)
                End If
            Else
                parentNode.AppendChild(newNode)
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Chooses the comparison by the first node's name. Three keys compare a property's text
    ''' case-insensitively, and one compares an attribute value exactly.
    ''' </summary>
    Private Shared Function NodesMatch(ByVal first As XmlNode, ByVal second As XmlNode) As Boolean

        Select Case first.Name
            Case Strings.StringTable.GetString57() : Return AttributesMatch(first, second)
            Case Strings.StringTable.GetString63() : Return FindPropertyText(first, Strings.StringTable.GetString79()).ToLower = FindPropertyText(second, Strings.StringTable.GetString79()).ToLower
            Case Strings.StringTable.GetString58() : Return FindPropertyText(first, Strings.StringTable.GetString55()).ToLower = FindPropertyText(second, Strings.StringTable.GetString55()).ToLower
            Case Strings.StringTable.GetString65() : Return FindPropertyText(first, Strings.StringTable.GetString79()).ToLower = FindPropertyText(second, Strings.StringTable.GetString79()).ToLower
            Case Strings.StringTable.GetString66() : Return second.Attributes(Strings.StringTable.GetString54()).Value = first.Attributes(Strings.StringTable.GetString54()).Value
            ' Compares properties by position and stops at the first text that differs. Extra
            ' properties in the second node are ignored; missing ones mean no match.
            Case Strings.StringTable.GetString72(), Strings.StringTable.GetString70()

                ' Starting at -1 makes the first pass read index 0. With first properties "a","b",
                ' a second node with "a","b","c" matches, but one with only "a" gets Nothing at
                ' index 1 and does not match. A first node with no properties matches anything.
                Dim index As Integer = -1
                Dim firstProperties As XmlNodeList = first.SelectNodes(Strings.StringTable.GetString52())
                Dim secondProperties As XmlNodeList = second.SelectNodes(Strings.StringTable.GetString52())
                For Each firstProperty As XmlNode In firstProperties
                    index += 1
                    Dim secondProperty As XmlNode = secondProperties(index)
                    If secondProperty Is Nothing OrElse firstProperty.InnerText <> secondProperty.InnerText Then Return False

                Next
                Return True

            ' Any other name matches any node with the same name, so the first unclaimed target
            ' child of that name is taken.
            Case Else : Return first.Name = second.Name
        End Select

    End Function


End Class
End Namespace
