Imports Autodesk.AutoCAD.DatabaseServices
Imports OfficeOpenXml
Imports SheetSetVBDotNet

''' <summary>
''' SSCreator's public calls, called as other code calls them.
''' </summary>
Public Class ApiTests
    Private Shared Function Open(ByVal file As String) As Database
        Dim db As New Database(False, True)
        db.ReadDwgFile(file, FileOpenMode.OpenForReadAndAllShare, True, "")
        Return db
    End Function

    <Fact>
    Public Sub NODXrecordString_IsSavedWithTheDrawing_AndAMissingOneGivesTheDefault()
        Dim file As String = Path.Combine(NewFolder(), "x.dwg")
        Dim ssc As New SSCreator
        Dim db As New Database(True, True)
        Using trans As Transaction = db.TransactionManager.StartTransaction
            ' The dictionary and key do not exist yet, so the given default comes back.
            Assert.Equal("none", ssc.getNODXrecordString(db, trans, "APP", "KEY", "none"))
            Assert.True(ssc.addNODXrecordString(db, trans, "APP", "KEY", "one"))
            ' A second add under the same key is expected to succeed and replace the first, so
            ' "two" is read back after the save.
            Assert.True(ssc.addNODXrecordString(db, trans, "APP", "KEY", "two"))
            trans.Commit()
        End Using
        db.SaveAs(file, DwgVersion.Current)
        db = Open(file)
        Using trans As Transaction = db.TransactionManager.StartTransaction
            Assert.Equal("two", ssc.getNODXrecordString(db, trans, "APP", "KEY", "none"))
            ' A key absent from an existing dictionary also gives the default.
            Assert.Equal("none", ssc.getNODXrecordString(db, trans, "APP", "OTHER", "none"))
        End Using
    End Sub

    <Fact>
    Public Sub ListLayoutsInDWG_UpperCasesTheLayoutsButModel_AndNamesAMissingFile()
        Dim folder As String = NewFolder()
        ' The layout renamed from A3 to Detail is expected back upper-cased as DETAIL, and the
        ' Model layout is left out of the list.
        File.WriteAllText(Path.Combine(folder, "t.dwg"), TemplateDrawing.Replace("""A3""", """Detail"""))
        Assert.Equal({"A1", "DETAIL"}, SSCreator.ListLayoutsInDWG(Path.Combine(folder, "t.dwg")))
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() SSCreator.ListLayoutsInDWG(Path.Combine(folder, "none.dwg")))
        ' A missing file must give a message that names the full path.
        Assert.Contains(Path.Combine(folder, "none.dwg"), ex.Message)
    End Sub

    <Fact>
    Public Sub CopyLayout_CopiesTheEntitiesAndThePageSetup_OrReturnsFalse()
        Dim folder As String = NewFolder()
        WriteTemplate(Path.Combine(folder, "t.dwg"))
        Dim source As Database = Open(Path.Combine(folder, "t.dwg"))
        Dim dest As New Database(True, True)
        Assert.True(SSCreator.CopyLayout(source, dest, "A1", "Sheet"))
        ' A2 is not a layout of the source, so the call returns false, and no Other layout appears
        ' in the list checked below.
        Assert.False(SSCreator.CopyLayout(source, dest, "A2", "Other"))
        dest.SaveAs(Path.Combine(folder, "d.dwg"), DwgVersion.Current)
        Dim saved = XDocument.Load(Path.Combine(folder, "d.dwg")).Root
        ' The saved drawing is plain XML, so the copied layout's block is found through its block
        ' attribute, and that block's entity elements are then compared.
        Dim block As String = saved.Elements("layout").Single(Function(e) e.@name = "Sheet").@block
        Assert.Equal({"Line"}, saved.Elements("block").Single(Function(e) e.@name = block).Elements("entity").Select(Function(e) e.@type))
        ' Only the page setup used by the copied layout, "A1 PDF", is expected in the
        ' destination's plot settings.
        Assert.Equal({"A1 PDF"}, saved.Elements("plotsettings").Select(Function(e) e.@name))
        Assert.Equal({"LAYOUT1", "SHEET"}, SSCreator.ListLayoutsInDWG(Path.Combine(folder, "d.dwg")))
    End Sub

    <Fact>
    Public Sub ReadSheet_IsZeroBased_EmptiesHiddenRows_AndTrimsUnlessNoTrim()
        Using package As New ExcelPackage
            Dim ws As ExcelWorksheet = package.Workbook.Worksheets.Add("s")
            ws.Cells(1, 1).Value = " a "
            ws.Cells(2, 1).Value = "hidden"
            ws.Cells(3, 2).Value = "c"
            ws.Row(2).Hidden = True
            Dim table As String(,) = SSCreator.readSheet(ws)
            ' Cells reach row 3 and column 2, so the table is 3 by 2 and indexed from 0. For
            ' example, cell (3, 2) lands at table(2, 1).
            Assert.Equal({3, 2}, {table.GetLength(0), table.GetLength(1)})
            ' The hidden row reads as an empty string, and " a " is trimmed to "a".
            Assert.Equal({"a", "", "", "c"}, {table(0, 0), table(1, 0), table(2, 0), table(2, 1)})
            ' Passing True keeps the surrounding spaces.
            Assert.Equal(" a ", SSCreator.readSheet(ws, True)(0, 0))
        End Using
    End Sub

    <Fact>
    Public Sub MessageboxRelease_ShowsTheQueuedMessagesInOneDialog_ThenMessagesShowAtOnce()
        Dim texts As New List(Of String)
        Using answerer As New DialogAnswerer(
            Sub(dialog)
                texts.Add(If(TypeOf dialog Is frmMessages, DirectCast(dialog, frmMessages).txText.Text, ""))
                DialogAnswerer.Press(dialog, "OK")
            End Sub)
            SSCreator.MessageBoxSuppress()
            SSCreator.MessageBoxShow("first")
            SSCreator.MessageBoxShow("second")
            ' While suppressed, MessageBoxShow queues text and opens no dialog.
            Assert.Empty(answerer.Seen)
            SSCreator.MessageboxRelease("Job")
            Assert.Contains("Job", answerer.Seen.Single)
            ' Line breaks are normalised to CRLF, so LF or CRLF in the text box both match the two
            ' queued lines joined.
            Assert.Equal("first" & vbCrLf & "second", texts.Single.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
            SSCreator.MessageBoxShow("now")
            ' After release, suppression has ended, so "now" opens a second dialog at once.
            Assert.Equal(2, answerer.Seen.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ValidCadVersion_ComparesTheFirstFourCharactersOfACADVER()
        Dim original As Object = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("ACADVER")
        Try
            Assert.True(SSCreator.ValidCadVersion(25.1))
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("ACADVER", "25.2s")
            ' "25.2s" gives "25.2" as its first four characters, which does not match 25.1, so the
            ' check fails.
            Assert.False(SSCreator.ValidCadVersion(25.1))
        Finally
            ' Restoring ACADVER in Finally keeps the changed value from reaching other tests even
            ' when an assertion fails.
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("ACADVER", original)
        End Try
    End Sub
End Class
