Imports OfficeOpenXml

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts commands as their user does, at the AutoCAD stand-in's command line, and makes the
''' workbooks and template drawings they read.
''' </summary>
Public Module TestKit
    ''' <summary>
    ''' Runs the command line of the AutoCAD stand-in with the plug-in loaded, on these input
    ''' lines, and returns what it printed.
    ''' </summary>
    Public Function RunHost(ParamArray lines As String()) As String
        Dim output As New StringWriter
        Dim oldOut As TextWriter = Console.Out
        Dim oldIn As TextReader = Console.In
        Console.SetOut(output)
        Console.SetIn(New StringReader(String.Join(vbLf, lines) & vbLf))
        Try
            Autodesk.AutoCAD.ApplicationServices.CommandLine.Run(GetType(SheetSetVBDotNet.SSCreator).Assembly.Location)
        Finally
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
        End Try
        Return output.ToString
    End Function

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "ssc-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A template drawing of the stand-in's format with the layouts A1 and A3.
    ''' </summary>
    Public Sub WriteTemplate(ByVal file As String)
        IO.File.WriteAllText(file, TemplateDrawing)
    End Sub

    Public Const TemplateDrawing As String =
        "<drawing>" &
        "<block name=""*Paper_Space""><entity type=""Line"" layer=""Frame""/></block>" &
        "<block name=""*Paper_Space0""><entity type=""Circle"" layer=""0""/></block>" &
        "<layout name=""A1"" block=""*Paper_Space"" plotsettings=""A1 PDF""/>" &
        "<layout name=""A3"" block=""*Paper_Space0""/>" &
        "<plotsettings name=""A1 PDF"" device=""DWG To PDF.pc3"" media=""ISO_A1""/>" &
        "</drawing>"

    ''' <summary>
    ''' The settings of a workbook that builds Tower.dst in its own folder from template.dwg.
    ''' </summary>
    Public Function DefaultSettings() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"sheet set file", "Tower"}, {"sheet set name", "Tower"}, {"sheet set folder", "."},
            {"subset folders", "YES"}, {"template drawing", "template.dwg"}, {"template layout", "A1"},
            {"sheet folder", "sheets"}, {"description", "A tower"}, {"project name", "Tower project"},
            {"project number", "T-1"}, {"project phase", "Design"}}
    End Function

    ''' <summary>
    ''' A sheets row under SheetHeaders.
    ''' </summary>
    Public Function Row(ByVal number As String, ByVal title As String, Optional ByVal subset As String = "", Optional ByVal subsetFolder As String = "", Optional ByVal xrefTags As String = "") As String()
        Return {number, title, "", subset, subsetFolder, "", "", "", "", "", "", "", xrefTags, ""}
    End Function

    Public ReadOnly SheetHeaders As String() = {"NUMBER", "TITLE", "FILE NAME", "SUBSET", "SUBSET FOLDER", "COMMENTS", "LAYOUT NAME", "DESCRIPTION", "REVISION NUMBER", "REVISION DATE", "ISSUE PURPOSE", "CATEGORY", "XREF TAGS", "Drawn by"}

    ''' <summary>
    ''' Writes folder\book.xlsx with the worksheets settings, sheet set properties, sheet
    ''' properties and sheets (rows under SheetHeaders), plus any other worksheets given as name
    ''' and rows. Worksheets named in leaveOut are not written. Also writes folder\template.dwg.
    ''' </summary>
    Public Function MakeWorkbook(ByVal folder As String, ByVal settings As Dictionary(Of String, String), ByVal sheets As String()(), Optional ByVal others As Dictionary(Of String, String()()) = Nothing, Optional ByVal leaveOut As String = "") As String
        WriteTemplate(Path.Combine(folder, "template.dwg"))
        Dim book As String = Path.Combine(folder, "book.xlsx")
        Dim sheetRows As New List(Of String())({SheetHeaders})
        sheetRows.AddRange(sheets)
        Dim worksheets As New Dictionary(Of String, String()()) From {
            {"settings", settings.Select(Function(kv) New String() {kv.Key, kv.Value}).ToArray},
            {"sheet set properties", {New String() {"Name", "Value"}, New String() {"Client", "ACME"}, New String() {"Sheets", "#SHEETCOUNT"}}},
            {"sheet properties", {New String() {"Name", "Value"}, New String() {"Drawn by", "Nobody"}}},
            {"sheets", sheetRows.ToArray}}
        If others IsNot Nothing Then
            For Each kv In others
                worksheets(kv.Key) = kv.Value
            Next
        End If
        Using package As New ExcelPackage
            For Each kv In worksheets
                If kv.Key = leaveOut Then Continue For
                Dim ws As ExcelWorksheet = package.Workbook.Worksheets.Add(kv.Key)
                For r As Integer = 0 To kv.Value.Length - 1
                    For c As Integer = 0 To kv.Value(r).Length - 1
                        ws.Cells(r + 1, c + 1).Value = kv.Value(r)(c)
                    Next
                Next
            Next
            package.SaveAs(New FileInfo(book))
        End Using
        Return book
    End Function

    ''' <summary>
    ''' The XML of a sheet set file (the stand-in stores each byte Xor &amp;H5A).
    ''' </summary>
    Public Function ReadDst(ByVal dstFile As String) As Xml.XmlDocument
        Dim bytes As Byte() = IO.File.ReadAllBytes(dstFile).Select(Function(b) CByte(b Xor &H5A)).ToArray
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(Text.Encoding.UTF8.GetString(bytes).TrimStart(ChrW(&HFEFF)))
        Return doc
    End Function

    ''' <summary>
    ''' The texts of the properties named name, anywhere in the document, in order.
    ''' </summary>
    Public Function Props(ByVal doc As Xml.XmlDocument, ByVal name As String) As String()
        Return doc.SelectNodes("//AcSmProp[@propname='" & name & "']").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText).ToArray
    End Function
End Module

''' <summary>
''' Tests of the commands: the licence stand-in answers paid while they run.
''' </summary>
Public MustInherit Class PaidCommandTests
    Implements IDisposable

    Protected Sub New()
        AppStore.LicenseChecker.SetForTests(AppStore.LicenseKind.Full)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AppStore.LicenseChecker.SetForTests(AppStore.LicenseKind.None)
    End Sub
End Class

''' <summary>
''' Answers the modal dialogs that a command opens, from another thread: each dialog is handed
''' once to answer, on the dialog's own thread, and its title is kept in Seen. A dialog still
''' open five seconds later is closed.
''' </summary>
Public Class DialogAnswerer
    Implements IDisposable
    Public ReadOnly Seen As New List(Of String)
    Private running As Boolean = True

    Public Sub New(ByVal answer As Action(Of Form))
        Dim polls As New Dictionary(Of Form, Integer)
        Dim worker As New Threading.Thread(
            Sub()
                Do
                    Threading.Thread.Sleep(200)
                    If Not running Then Exit Do
                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
                        If Not (f.Modal AndAlso f.Visible) Then Continue For
                        If polls.ContainsKey(f) Then
                            polls(f) += 1
                            If polls(f) = 25 Then
                                Seen.Add("left open: " & f.Text)
                                f.BeginInvoke(Sub() f.Close())
                            End If
                            Continue For
                        End If
                        polls(f) = 0
                        Try
                            f.Invoke(Sub()
                                         Seen.Add(f.Text)
                                         answer(f)
                                     End Sub)
                        Catch ex As Exception
                            Seen.Add(ex.ToString)
                        End Try
                    Next
                Loop
            End Sub)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        running = False
    End Sub

    ''' <summary>
    ''' Types text into the dialog's first text or combo box, if it has one, then presses the
    ''' visible button whose text is buttonText (an ampersand aside). False when there is none.
    ''' </summary>
    Public Shared Function Press(ByVal dialog As Form, ByVal buttonText As String, Optional ByVal text As String = Nothing) As Boolean
        Dim all As New List(Of Control)
        Dim walk As Action(Of Control) = Sub(c)
                                             all.Add(c)
                                             For Each child As Control In c.Controls
                                                 walk(child)
                                             Next
                                         End Sub
        walk(dialog)
        If text IsNot Nothing Then all.First(Function(c) TypeOf c Is TextBox OrElse (TypeOf c Is ComboBox AndAlso DirectCast(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown)).Text = text
        Dim button As Button = all.OfType(Of Button).FirstOrDefault(Function(c) c.Visible AndAlso c.Text.Replace("&", "") = buttonText)
        If button Is Nothing Then Return False
        button.PerformClick()
        Return True
    End Function
End Class
