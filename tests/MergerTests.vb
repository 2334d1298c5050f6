Imports DstXmlSync

''' <summary>
''' XmlMerger.ConvertDstFiles merges other sheet set files into a target one, on files written here.
''' </summary>
Public Class MergerTests
    ''' <summary>
    ''' This is the inverse of ReadDst: each UTF-8 byte is Xor'ed with &amp;H5A, so the files
    ''' written here can be read back through it.
    ''' </summary>
    Private Shared Function Encode(ByVal xml As String) As Byte()
        Return Text.Encoding.UTF8.GetBytes(xml).Select(Function(b) CByte(b Xor &H5A)).ToArray
    End Function

    Private Shared Function WriteDst(ByVal file As String, ByVal xml As String) As String
        IO.File.WriteAllBytes(file, Encode(xml))
        Return file
    End Function

    ''' <summary>
    ''' Props finds properties by the propname attribute written here.
    ''' </summary>
    Private Shared Function P(ByVal name As String, ByVal text As String) As String
        Return "<AcSmProp propname=""" & name & """>" & text & "</AcSmProp>"
    End Function

    Private Shared Function Sheet(ByVal id As String, ByVal number As String, ByVal title As String) As String
        Return "<AcSmSheet ID=""" & id & """>" & P("Number", number) & P("Title", title) & "</AcSmSheet>"
    End Function

    Private Shared Function FileRef(ByVal id As String, ByVal file As String) As String
        Return "<AcSmFileReference ID=""" & id & """>" & P("FileName", file) & "</AcSmFileReference>"
    End Function

    Private Shared Function Ref(ByVal id As String, ByVal target As String) As String
        Return "<AcSmObjectReference ID=""" & id & """>" & P("referencedobject", target) & "</AcSmObjectReference>"
    End Function

    ''' <summary>
    ''' Both files share the IDs g0 and g1 and the name Tower for their top nodes.
    ''' </summary>
    Private Shared Function SheetSet(ByVal body As String) As String
        Return "<AcSmDatabase ID=""g0""><AcSmSheetSet ID=""g1"">" & P("Name", "Tower") & body & "</AcSmSheetSet></AcSmDatabase>"
    End Function

    ''' <summary>
    ''' Writes Main.dst and Other.dst, asserts that the merge returns True (showing messages if
    ''' not), and returns the merged Main.dst. messages is ByRef so callers can read it afterwards.
    ''' </summary>
    Private Shared Function Merge(ByVal folder As String, ByVal target As String, ByVal other As String, Optional ByRef messages As String = "") As Xml.XmlDocument
        Dim file As String = WriteDst(Path.Combine(folder, "Main.dst"), SheetSet(target))
        Assert.True(XmlMerger.ConvertDstFiles(file, {WriteDst(Path.Combine(folder, "Other.dst"), SheetSet(other))}, messages), messages)
        Return ReadDst(file)
    End Function

    <Fact>
    Public Sub ConvertDstFiles_PairsNodes_InsertsTheOthers_AndRenamesClashingIds()
        Dim doc As Xml.XmlDocument = Merge(NewFolder(),
            "<AcSmCustomPropertyBag ID=""g2""><AcSmCustomPropertyValue ID=""g3"" propname=""Client"">" & P("Value", "ACME") & "</AcSmCustomPropertyValue></AcSmCustomPropertyBag>" &
            "<AcSmResources ID=""g4"">" & FileRef("g5", "C:\a") & "</AcSmResources>" &
            "<AcSmSubset ID=""g6"">" & P("Name", "Floors") & Sheet("g7", "1", "Plan") & "</AcSmSubset>",
            "<AcSmCustomPropertyBag ID=""h2""><AcSmCustomPropertyValue ID=""g3"" propname=""Phase"">" & P("Value", "Design") & "</AcSmCustomPropertyValue>" &
            "<AcSmCustomPropertyValue ID=""h3"" propname=""Client"">" & P("Value", "Other") & "</AcSmCustomPropertyValue></AcSmCustomPropertyBag>" &
            "<AcSmResources ID=""h4"">" & FileRef("g5", "C:\b") & FileRef("h5", "C:\a") & "</AcSmResources>" &
            "<AcSmCalloutBlocks ID=""h8""><AcSmAcDbBlockRecordReference ID=""g6"">" & P("Name", "Tag") & "</AcSmAcDbBlockRecordReference></AcSmCalloutBlocks>" &
            "<AcSmSubset ID=""h6"">" & P("Name", "FLOORS") & Sheet("h9", "2", "Plan") & Sheet("g7", "1", "Roof") & Sheet("h7", "1", "Plan") & "</AcSmSubset>")
        ' Custom properties pair by propname, not ID: the other's Client (ID h3) is dropped, while
        ' Phase is added even though its ID g3 clashes.
        Assert.Equal({"ACME", "Design"}, Props(doc, "Value"))
        ' File references pair by FileName, so h5 (C:\a) pairs with g5, and the other's g5 (C:\b)
        ' is inserted.
        Assert.Equal({"C:\a", "C:\b"}, Props(doc, "FileName"))
        ' Subsets pair by name regardless of case, so FLOORS merges into Floors.
        Assert.Equal(1, doc.SelectNodes("//AcSmSubset").Count)
        ' Sheets pair on number and title together: h7 (1/Plan) pairs with g7, and 2/Plan and
        ' 1/Roof are added after it in the other file's order.
        Assert.Equal({"1/Plan", "2/Plan", "1/Roof"}, Props(doc, "Number").Zip(Props(doc, "Title"), Function(n, t) n & "/" & t))
        ' The unpaired AcSmCalloutBlocks lands right after AcSmResources, the node it followed in
        ' the other file.
        Assert.Equal("AcSmCalloutBlocks", doc.SelectSingleNode("//AcSmResources").NextSibling.Name)
        Dim ids As String() = doc.SelectNodes("//@ID").Cast(Of Xml.XmlNode).Select(Function(a) a.Value).ToArray
        ' The other's g3, g5, g6 and g7 all clash with target IDs, yet every ID is unique after
        ' the merge.
        Assert.Equal(ids.Length, ids.Distinct.Count)
        ' The inserted Roof sheet, whose ID g7 clashed, gets g followed by 36 GUID characters.
        Assert.Matches("^g[0-9a-f-]{36}$", doc.SelectSingleNode("//AcSmSheet[AcSmProp='Roof']/@ID").Value)
        ' With no AcSmResources in the target, AcSmCalloutBlocks goes after its first AcSmFileReference.
        doc = Merge(NewFolder(), FileRef("g2", "C:\new") & Sheet("g3", "1", "Plan"), "<AcSmCalloutBlocks ID=""h8""/>")
        Assert.Equal("AcSmCalloutBlocks", doc.SelectSingleNode("//AcSmFileReference").NextSibling.Name)
        ' A file reference with fewer properties than the target's is not paired, and the merge goes on.
        doc = Merge(NewFolder(), "<AcSmResources ID=""g2""><AcSmFileReference ID=""g3"">" & P("FileName", "C:\a") & P("Desc", "x") & "</AcSmFileReference></AcSmResources>",
                    "<AcSmResources ID=""h2"">" & FileRef("h3", "C:\a") & "</AcSmResources>" & Sheet("h4", "2", "Roof"))
        ' The unpaired reference is inserted, so C:\a appears twice.
        Assert.Equal({"C:\a", "C:\a"}, Props(doc, "FileName"))
        ' The sheet after the unpaired reference is still inserted, which shows the merge went on.
        Assert.Equal({"Roof"}, Props(doc, "Title"))
    End Sub

    <Fact>
    Public Sub ConvertDstFiles_PointsEveryReferenceAtTheIdThatStays()
        ' The selection set is inserted before its second sheet pairs with the target's g7.
        Dim doc As Xml.XmlDocument = Merge(NewFolder(),
            "<AcSmSubset ID=""g6"">" & P("Name", "Floors") & Sheet("g7", "1", "Plan") & "</AcSmSubset>",
            "<AcSmSheetSelSets ID=""h10""><AcSmSheetSelSet ID=""h11"">" & P("Name", "Issue") & Ref("h12", "h9") & Ref("h13", "h7") & "</AcSmSheetSelSet></AcSmSheetSelSets>" &
            "<AcSmSubset ID=""h6"">" & P("Name", "Floors") & Sheet("h9", "2", "Roof") & Sheet("h7", "1", "Plan") & "</AcSmSubset>")
        ' h13 pointed at h7, which paired with g7, so it now names g7; h12 keeps h9, the ID of an
        ' inserted sheet.
        Assert.Equal({"h9", "g7"}, Props(doc, "referencedobject"))
    End Sub

    <Fact>
    Public Sub ConvertDstFiles_BacksUpTheTarget_RemovesTheXmlItMade_AndFailsOnAMissingTarget()
        Dim folder As String = NewFolder()
        Dim messages As String = ""
        Merge(folder, Sheet("g2", "1", "Plan"), Sheet("g3", "2", "Roof"), messages)
        ' The .bak file holds the target's bytes from before the merge.
        Assert.Equal(Encode(SheetSet(Sheet("g2", "1", "Plan"))), File.ReadAllBytes(Path.Combine(folder, "Main.dst.bak")))
        Assert.Equal({"Plan", "Roof"}, Props(ReadDst(Path.Combine(folder, "Main.dst")), "Title"))
        ' No Main.xml or Other.xml remains beside the .dst files.
        Assert.False(File.Exists(Path.Combine(folder, "Main.xml")))
        Assert.False(File.Exists(Path.Combine(folder, "Other.xml")))
        ' messages names the merged-in file.
        Assert.Contains("Other.dst", messages)
        ' An XML twin that was there before the merge is kept.
        File.WriteAllText(Path.Combine(folder, "Main.xml"), "")
        Merge(folder, Sheet("g2", "1", "Plan"), Sheet("g3", "2", "Roof"))
        Assert.True(File.Exists(Path.Combine(folder, "Main.xml")))
        messages = ""
        ' A missing target yields False and a message rather than an exception.
        Assert.False(XmlMerger.ConvertDstFiles(Path.Combine(folder, "Missing.dst"), {Path.Combine(folder, "Other.dst")}, messages))
        Assert.NotEqual("", messages)
    End Sub
End Class
