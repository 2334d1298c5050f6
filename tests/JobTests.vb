''' <summary>
''' The three commands, typed at the AutoCAD stand-in's command line as their user types them.
''' </summary>
Public Class JobTests
    Inherits PaidCommandTests

    <Fact>
    Public Sub RunSSC_NoDialogs_BuildsTheSheetSetFromTheTypedWorkbook()
        ' Only the workbook path is typed and no DialogAnswerer runs, so the final check that no
        ' form is open shows that this run of the hyphen-prefixed command left no dialog behind.
        Dim folder As String = NewFolder()
        ' Cells follow SheetHeaders: the third row fills FILE NAME with detail-one, the second
        ' fills LAYOUT NAME with Roof layout, and the first fills DESCRIPTION, the revision
        ' columns, ISSUE PURPOSE, CATEGORY and Drawn by.
        Dim book As String = MakeWorkbook(folder, DefaultSettings(), {
            New String() {"A-101", "Plan", "", "Floors", "", "", "", "Ground plan", "1", "2026-01-02", "Tender", "Plans", "", "Ann"},
            New String() {"A-102", "Roof", "", "Floors\Upper", "", "", "Roof layout", "", "", "", "", "", "", ""},
            New String() {"D-1", "Detail", "detail-one", "Details", "", "", "", "", "", "", "", "", "", ""}})
        Dim output As String = RunHost("-PELREDEXSheetSetCreator", book)
        Assert.True(File.Exists(Path.Combine(folder, "Tower.dst")), output)
        Dim dst As Xml.XmlDocument = ReadDst(Path.Combine(folder, "Tower.dst"))
        Assert.Equal({"A-101", "A-102", "D-1"}, Props(dst, "Number"))
        ' Name properties also belong to other objects, so the titles, the layout name Roof layout
        ' and the template layout A1 are filtered out. What remains is the sheet set name and then
        ' the subsets: Floors\Upper adds Upper under Floors without repeating Floors.
        Assert.Equal({"Tower", "Floors", "Upper", "Details"}, Props(dst, "Name").Where(Function(n) n <> "A1" AndAlso n <> "Plan" AndAlso n <> "Roof layout" AndAlso n <> "Detail").ToArray)
        ' DefaultSettings has subset folders YES, so each subset path becomes nested folders under
        ' sheets, and the drawing is named NUMBER_TITLE.dwg.
        Assert.True(File.Exists(Path.Combine(folder, "sheets", "Floors", "A-101_Plan.dwg")), output)
        Assert.True(File.Exists(Path.Combine(folder, "sheets", "Floors", "Upper", "A-102_Roof.dwg")))
        ' A FILE NAME cell replaces the NUMBER_TITLE name.
        Assert.True(File.Exists(Path.Combine(folder, "sheets", "Details", "detail-one.dwg")))
        Assert.Contains("OPENSHEETSET", output)
        Assert.Equal(0, Application.OpenForms.Count)
        ' A sheets worksheet of three columns, one of them a sheet property.
        folder = NewFolder()
        ' The empty row list is replaced, because a sheets entry in others overwrites the default
        ' worksheet of that name.
        book = MakeWorkbook(folder, DefaultSettings(), {}, New Dictionary(Of String, String()()) From {
            {"sheets", {New String() {"NUMBER", "TITLE", "Drawn by"}, New String() {"A-101", "Plan", "Ann"}}}})
        output = RunHost("-PELREDEXSheetSetCreator", book)
        ' The Drawn by column value reaches the file as a property Value.
        Assert.Contains("Ann", Props(ReadDst(Path.Combine(folder, "Tower.dst")), "Value"))
        Assert.Equal(0, Application.OpenForms.Count)
    End Sub

    <Fact>
    Public Sub RunSSC_AsksInDialogs()
        Dim folder As String = NewFolder()
        Dim settings As Dictionary(Of String, String) = DefaultSettings()
        settings("sheet set folder") = "out"
        ' template.dwg has only the layouts A1 and A3, so this name is not found; the layout
        ' dialog then gets 2.
        settings("template layout") = "Missing"
        Dim book As String = MakeWorkbook(folder, settings, {Row("A-101", "Plan")})
        Dim drawing As String = Path.Combine(folder, "sheets", "A-101_Plan.dwg")
        ' First run: the workbook is chosen in the file dialog, the missing folders are created
        ' and the second layout of the template (A3, with a circle) is chosen.
        Using answerer As New DialogAnswerer(
            Sub(dialog)
                Select Case dialog.Text
                    Case "Choose the sheet set workbook" : DialogAnswerer.Press(dialog, "Open", book)
                    Case "Sheet Set Creator" : DialogAnswerer.Press(dialog, "OK", "2")
                    Case Else : DialogAnswerer.Press(dialog, "Yes")
                End Select
            End Sub)
            RunHost("PELREDEXSheetSetCreator")
            ' Besides the file and layout dialogs, two more were seen, and Case Else answered both
            ' with Yes.
            Assert.Equal(4, answerer.Seen.Count)
        End Using
        Assert.Contains("Circle", File.ReadAllText(drawing))
        ' Second run: the sheet set file exists (overwrite it) and so does the drawing (keep it).
        File.WriteAllText(drawing, File.ReadAllText(drawing).Replace("Circle", "Kept"))
        Using answerer As New DialogAnswerer(
            Sub(dialog)
                If TypeOf dialog Is SheetSetVBDotNet.frmMessages Then
                    ' Press returns False when no such button exists, so a messages form without
                    ' No to all is closed with OK.
                    If Not DialogAnswerer.Press(dialog, "No to all") Then DialogAnswerer.Press(dialog, "OK")
                ElseIf dialog.Text = "Sheet Set Exists" Then
                    DialogAnswerer.Press(dialog, "Overwrite")
                Else
                    ' Any other dialog gets its first text or combo box filled: 2 for the layout
                    ' dialog, the workbook path for the file dialog.
                    DialogAnswerer.Press(dialog, If(dialog.Text = "Sheet Set Creator", "OK", "Open"), If(dialog.Text = "Sheet Set Creator", "2", book))
                End If
            End Sub)
            RunHost("PELREDEXSheetSetCreator")
            Assert.Contains("Sheet Set Exists", answerer.Seen)
        End Using
        Assert.Contains("Kept", File.ReadAllText(drawing))
        ' The sheet set file lands in the out folder, while the drawing stays under folder\sheets.
        Assert.Equal({"A-101"}, Props(ReadDst(Path.Combine(folder, "out", "Tower.dst")), "Number"))
    End Sub

    <Fact>
    Public Sub RunSSC_NoDialogs_IfDSTExists_MergesIntoTheExistingSheetSet()
        Dim folder As String = NewFolder()
        Dim book As String = MakeWorkbook(folder, DefaultSettings(), {Row("A-101", "Plan")})
        RunHost("-PELREDEXSheetSetCreator", book)
        ' This rewrites book.xlsx in the same folder, so book now points at the single A-102 row.
        MakeWorkbook(folder, DefaultSettings(), {Row("A-102", "Section")})
        ' The two answers come before the workbook path; Merge keeps the existing Tower.dst and
        ' adds the new rows to it.
        Dim output As String = RunHost("-PELREDEXSheetSetCreator2", "Merge", "Yes", book)
        Dim dst As String = Path.Combine(folder, "Tower.dst")
        Assert.Equal({"A-101", "A-102"}, Props(ReadDst(dst), "Number"))
        Assert.True(File.Exists(dst & ".bak"), output)
        ' No second sheet set file is left beside Tower.dst.
        Assert.False(File.Exists(Path.Combine(folder, "Tower2.dst")))
    End Sub
End Class
