Imports AppStore
Imports AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' The rules that the three commands rest on, each run from the stand-in's command line.
''' </summary>
Public Class RuleTests
    Inherits PaidCommandTests

    <Fact>
    Public Sub Licence_NoneStopsAtItsMessage_TrialStopsAfter13Sheets()
        Dim folder As String = NewFolder()
        ' Fourteen rows is one more than the trial message allows.
        Dim book As String = MakeWorkbook(folder, DefaultSettings(), Enumerable.Range(1, 14).Select(Function(i) Row("S-" & i, "Sheet " & i)).ToArray)
        ' This overrides the Full licence set by the PaidCommandTests constructor; Dispose sets
        ' None after the test.
        LicenseChecker.SetForTests(LicenseKind.None)
        Assert.Contains("No licence for this command.", RunHost("-PELREDEXSheetSetCreator", book))
        ' Without a licence the command stops at its message and writes no sheet set file.
        Assert.False(File.Exists(Path.Combine(folder, "Tower.dst")))
        LicenseChecker.SetForTests(LicenseKind.Trial)
        Using answerer As New DialogAnswerer(Sub(dialog) DialogAnswerer.Press(dialog, "OK"))
            Assert.Contains("Trial licence: at most 13 sheets are created.", RunHost("-PELREDEXSheetSetCreator", book))
            ' Under the trial, a single dialog appears and is answered OK, and the build still
            ' runs.
            Assert.Single(answerer.Seen)
        End Using
        Dim dst As Xml.XmlDocument = ReadDst(Path.Combine(folder, "Tower.dst"))
        Assert.Equal(13, Props(dst, "Number").Length)
        ' The #SHEETCOUNT value from the sheet set properties worksheet becomes 13, the number of
        ' sheets made, not the 14 rows.
        Assert.Contains("13", Props(dst, "Value"))
    End Sub

    <Fact>
    Public Sub UnsupportedVersion_StopsBeforeTheFirstPrompt()
        ' ACADVER is saved and restored in Finally, so later tests see the original value even if
        ' an assertion fails.
        Dim version As Object = AcCoreApp.GetSystemVariable("ACADVER")
        AcCoreApp.SetSystemVariable("ACADVER", "25.2s")
        Try
            Using answerer As New DialogAnswerer(Sub(dialog) DialogAnswerer.Press(dialog, "OK"))
                Assert.DoesNotContain("overwrite", RunHost("-PELREDEXSheetSetCreator2"))
                ' No overwrite prompt text appears, and the only dialog is Unsupported version.
                Assert.Equal({"Unsupported version"}, answerer.Seen)
            End Using
        Finally
            AcCoreApp.SetSystemVariable("ACADVER", version)
        End Try
    End Sub

    <Fact>
    Public Sub WorkbookProblems_AreReportedAndNoSheetIsMade()
        Dim folder As String = NewFolder()
        Dim settings As Dictionary(Of String, String) = DefaultSettings()
        ' The slash is rejected in a file name, and the template drawing setting is removed. Both
        ' are reported in the same output as the missing worksheet, so the checks list every
        ' problem instead of stopping at the first.
        settings("sheet set file") = "To/wer"
        settings.Remove("template drawing")
        Dim book As String = MakeWorkbook(folder, settings, {Row("A-101", "Plan")}, leaveOut:="sheet properties")
        Dim output As String = RunHost("-PELREDEXSheetSetCreator", book)
        Assert.Contains("The worksheet ""sheet properties"" is missing.", output)
        Assert.Contains("- The sheet set file name holds characters that are not allowed.", output)
        Assert.Contains("- The template drawing is missing.", output)
        ' A missing property worksheet alone stops the build before the sheet set file is written.
        output = RunHost("-PELREDEXSheetSetCreator", MakeWorkbook(folder, DefaultSettings(), {Row("A-101", "Plan")}, leaveOut:="sheet set properties"))
        Assert.Contains("The worksheet ""sheet set properties"" is missing.", output)
        Assert.False(File.Exists(Path.Combine(folder, "Tower.dst")))
        Assert.Equal(0, Application.OpenForms.Count)
        ' A question mark in a title and a comma in a subset path are rejected. The bad names are
        ' listed, no subset folder is made, and Tower.dst is written with no sheets.
        book = MakeWorkbook(folder, DefaultSettings(), {Row("A-101", "Plan?"), Row("A-102", "Section", "Floors\Up,per")})
        output = RunHost("-PELREDEXSheetSetCreator", book)
        Assert.Contains("These names hold characters that are not allowed", output)
        Assert.Contains("Floors\Up,per", output)
        Assert.False(Directory.Exists(Path.Combine(folder, "sheets", "Floors")))
        Assert.Empty(Props(ReadDst(Path.Combine(folder, "Tower.dst")), "Number"))
    End Sub

    <Fact>
    Public Sub RelativePaths_ResourcesCalloutsAndLabelBlock_AndAMissingTemplateLayout()
        Dim folder As String = NewFolder()
        Dim settings As Dictionary(Of String, String) = DefaultSettings()
        ' A path starting with .\ resolves against the workbook folder; the FileName checks below
        ' show that \drawings also lands under that folder.
        settings("sheet set folder") = ".\out"
        settings("sheet folder") = "\drawings"
        settings("template layout") = "Missing"
        settings("label block file") = "blocks.dwg"
        settings("label block name") = "Label"
        ' template.dwg, which MakeWorkbook writes, is named here and is then listed as a FileName.
        settings("page setup overrides") = "template.dwg"
        Directory.CreateDirectory(Path.Combine(folder, "res"))
        WriteTemplate(Path.Combine(folder, "blocks.dwg"))
        Dim book As String = MakeWorkbook(folder, settings, {Row("A-101", "Plan")}, New Dictionary(Of String, String()()) From {
            {"resources", {New String() {"Folder"}, New String() {"res"}}},
            {"callout blocks", {New String() {"File", "Name"}, New String() {"", ""}, New String() {"blocks.dwg", "Callout"}}}})
        RunHost("-PELREDEXSheetSetCreator", book)
        Dim files As String() = Props(ReadDst(Path.Combine(folder, "out", "Tower.dst")), "FileName")
        For Each expected As String In {"\drawings", "\res", "\blocks.dwg", "\template.dwg"}
            Assert.Contains(folder & expected, files)
        Next
        ' blocks.dwg is named both as the label block file and in the callout row, so it is listed
        ' twice.
        Assert.Equal(2, files.Count(Function(f) f = folder & "\blocks.dwg"))
        ' With the layout Missing and nothing typed for it, the drawing gets the Line from A1's
        ' paper space rather than A3's Circle.
        Assert.Contains("Line", File.ReadAllText(Path.Combine(folder, "drawings", "A-101_Plan.dwg")))
    End Sub

    <Fact>
    Public Sub Subsets_AreReusedByName_AndPlacedInTheirRowFolderOrTheSheetFolder()
        Dim folder As String = NewFolder()
        Dim settings As Dictionary(Of String, String) = DefaultSettings()
        ' With NO, sheets go straight into the sheet folder unless the row gives its own folder,
        ' as det does for D-1.
        settings("subset folders") = "NO"
        Dim book As String = MakeWorkbook(folder, settings, {Row("A-101", "Plan", "Floors"), Row("D-1", "Detail", "Details", "det"), Row("A-102", "Roof", "floors")})
        RunHost("-PELREDEXSheetSetCreator", book)
        Dim dst As Xml.XmlDocument = ReadDst(Path.Combine(folder, "Tower.dst"))
        ' floors reuses Floors regardless of case, which leaves exactly two subsets.
        Assert.Equal({"Floors", "Details"}, dst.SelectNodes("//AcSmSubset/AcSmProp[@propname='Name']").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText))
        Assert.True(File.Exists(Path.Combine(folder, "sheets", "A-101_Plan.dwg")))
        Assert.True(File.Exists(Path.Combine(folder, "sheets", "A-102_Roof.dwg")))
        Assert.True(File.Exists(Path.Combine(folder, "det", "D-1_Detail.dwg")))
        ' #SHEETCOUNT becomes 3, one for each row.
        Assert.Contains("3", Props(dst, "Value"))
    End Sub

    <Fact>
    Public Sub ExistingDrawings_AreKeptWithTheLayoutAdded_OrReplaced()
        Dim folder As String = NewFolder()
        Dim book As String = MakeWorkbook(folder, DefaultSettings(), {Row("A-101", "Plan")})
        RunHost("-PELREDEXSheetSetCreator", book)
        Dim drawing As String = Path.Combine(folder, "sheets", "A-101_Plan.dwg")
        ' Marker tags the kept drawing, and renaming its Plan layout to Other shows whether the
        ' command adds the layout again.
        File.WriteAllText(drawing, File.ReadAllText(drawing).Replace("Line", "Marker").Replace("name=""Plan""", "name=""Other"""))
        ' Yes overwrites the sheet set, and the second Yes keeps the existing drawing and adds the
        ' Plan layout to it.
        RunHost("-PELREDEXSheetSetCreator2", "Yes", "Yes", book)
        Dim kept As String = File.ReadAllText(drawing)
        Assert.Contains("Marker", kept)
        Assert.Contains("name=""Plan""", kept)
        ' Answering No for the drawing replaces it, so the Marker is gone.
        RunHost("-PELREDEXSheetSetCreator2", "Yes", "No", book)
        Assert.DoesNotContain("Marker", File.ReadAllText(drawing))
    End Sub

    <Fact>
    Public Sub ExistingSheetSet_IsOverwritten_KeptOnCancel_OrBackedUpAndMergedIn()
        Dim folder As String = NewFolder()
        Dim dst As String = Path.Combine(folder, "Tower.dst")
        Dim book As String = MakeWorkbook(folder, DefaultSettings(), {Row("A-101", "Plan")})
        RunHost("-PELREDEXSheetSetCreator", book)
        MakeWorkbook(folder, DefaultSettings(), {Row("A-102", "Section")})
        ' The hyphen command given only the workbook overwrites the existing file, so only A-102
        ' remains.
        RunHost("-PELREDEXSheetSetCreator", book)
        Assert.Equal({"A-102"}, Props(ReadDst(dst), "Number"))
        MakeWorkbook(folder, DefaultSettings(), {Row("A-103", "Elevation")})
        ' No at the first prompt cancels and leaves the file untouched.
        Assert.Contains("Cancelled: the sheet set file exists.", RunHost("-PELREDEXSheetSetCreator2", "No", "Yes", book))
        Assert.Equal({"A-102"}, Props(ReadDst(dst), "Number"))
        RunHost("-PELREDEXSheetSetCreator2", "MergeOverwrite", "Yes", book)
        ' Unlike Merge, which kept A-101 ahead of A-102, MergeOverwrite puts the new A-103 before
        ' the existing A-102.
        Assert.Equal({"A-103", "A-102"}, Props(ReadDst(dst), "Number"))
        Assert.True(File.Exists(dst & ".bak"))
        Assert.False(File.Exists(Path.Combine(folder, "Tower2.dst")))
    End Sub

    <Fact>
    Public Sub Xrefs_AreAttachedByTag_OnTheirLayer_AtXY_WithARelativePath()
        Dim folder As String = NewFolder()
        WriteTemplate(Path.Combine(folder, "grid.dwg"))
        WriteTemplate(Path.Combine(folder, "site.dwg"))
        ' A-101's tags Grid; other match the grid rows regardless of case, yet only grid.dwg is
        ' attached; missing.dwg, also tagged grid, is not. The tag none matches no row.
        Dim book As String = MakeWorkbook(folder, DefaultSettings(), {Row("A-101", "Plan", xrefTags:="Grid; other"), Row("A-102", "Roof", xrefTags:="none")}, New Dictionary(Of String, String()()) From {
            {"xrefs", {New String() {"folder", "file", "layer", "x", "y", "tags", "relative path"},
                       New String() {".", "grid.dwg", "X-Grid", "12,5", "7.5", "grid", "yes"},
                       New String() {".", "missing.dwg", "", "0", "0", "grid", ""},
                       New String() {".", "site.dwg", "", "1", "2", "site", ""}}}})
        Dim output As String
        Using answerer As New DialogAnswerer(Sub(dialog) DialogAnswerer.Press(dialog, "OK"))
            output = RunHost("-PELREDEXSheetSetCreator", book)
            Assert.Equal({"Sheet Set Creator"}, answerer.Seen)
        End Using
        Assert.Contains("No xref has the tags ""none"".", output)
        Dim drawing As XDocument = XDocument.Load(Path.Combine(folder, "sheets", "A-101_Plan.dwg"))
        Dim xref As XElement = drawing.Root.Elements("xref").Single
        ' The path is stored relative to the drawing in folder\sheets, back up to grid.dwg.
        Assert.Equal("..\grid.dwg", xref.@path)
        Dim insert As XElement = drawing.Descendants("insert").Single
        ' The insert uses the xref's name as its block, on layer X-Grid; the x cell 12,5 with a
        ' comma is read as 12.5.
        Assert.Equal({xref.@name, "X-Grid", "12.5", "7.5"}, {insert.@block, insert.@layer, insert.@x, insert.@y})
        Assert.Contains("X-Grid", drawing.Root.Elements("layer").Select(Function(l) l.@name))
    End Sub
End Class
