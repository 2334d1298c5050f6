Imports AppStore

''' <summary>
''' The three commands, typed at the AutoCAD stand-in's command line as their user types them.
''' </summary>
Public Class JobTests
    Implements IDisposable

    Public Sub New()
        LicenseChecker.SetForTests(LicenseKind.Full)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        LicenseChecker.SetForTests(LicenseKind.None)
    End Sub

    <Fact>
    Public Sub RunSSC_NoDialogs_BuildsTheSheetSetFromTheTypedWorkbook()
        Dim folder As String = NewFolder()
        Dim book As String = MakeWorkbook(folder, DefaultSettings(), {
            New String() {"A-101", "Plan", "", "Floors", "", "", "", "Ground plan", "1", "2026-01-02", "Tender", "Plans", "", "Ann"},
            New String() {"A-102", "Roof", "", "Floors\Upper", "", "", "Roof layout", "", "", "", "", "", "", ""},
            New String() {"D-1", "Detail", "detail-one", "Details", "", "", "", "", "", "", "", "", "", ""}})
        Dim output As String = RunHost("-PELREDEXSheetSetCreator", book)
        Assert.True(File.Exists(Path.Combine(folder, "Tower.dst")), output)
        Dim dst As Xml.XmlDocument = ReadDst(Path.Combine(folder, "Tower.dst"))
        Assert.Equal({"A-101", "A-102", "D-1"}, Props(dst, "Number"))
        Assert.Equal({"Tower", "Floors", "Upper", "Details"}, Props(dst, "Name").Where(Function(n) n <> "A1" AndAlso n <> "Plan" AndAlso n <> "Roof layout" AndAlso n <> "Detail").ToArray)
        Assert.True(File.Exists(Path.Combine(folder, "sheets", "Floors", "A-101_Plan.dwg")), output)
        Assert.True(File.Exists(Path.Combine(folder, "sheets", "Floors", "Upper", "A-102_Roof.dwg")))
        Assert.True(File.Exists(Path.Combine(folder, "sheets", "Details", "detail-one.dwg")))
        Assert.Contains("OPENSHEETSET", output)
    End Sub
End Class
