' Adds AutoCAD commands that read a workbook of settings and sheet rows and build a sheet set from
' it, with subsets, sheets and their drawings, custom properties, label and callout blocks,
' resource folders and tagged xrefs. Each command checks the AutoCAD version, sets the shared
' prevDialogSuppressedInCode and existingDstAction fields, then calls
' SheetSetBuilder.BuildSheetSet. BuildSheetSet fills builder fields through readWorkbook and
' validates them. It handles an existing sheet set file, creates sheets row by row in CreateSheets
' and AddSheetToSet, and then lets ApplyXrefs open each tagged drawing. While MessageBoxSuppress
' is active, messages are queued and MessageboxRelease shows them together.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Microsoft.VisualBasic.ApplicationServices
Imports OfficeOpenXml
Imports Toolbox
Imports ACSMCOMPONENTS24Lib
Imports Strings
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports WinForms = System.Windows.Forms

Namespace SheetSetVBDotNet
''' <summary>
''' Holds the command entry points, the Shared message-queue fields and the Shared helpers that the
''' nested SheetSetBuilder calls. Shared fields keep their values between command runs in the same
''' session, so each command sets prevDialogSuppressedInCode before building.
''' </summary>
Public Class SSCreator

#Region "XData function"
    ''' <summary>
    ''' Stores one string as an Xrecord named XrecordName inside a sub-dictionary named NODname of
    ''' the named objects dictionary, creating that sub-dictionary on first use. The caller owns the
    ''' transaction and must commit it for anything to persist. Any exception gives False instead of
    ''' propagating.
    ''' </summary>
    Public Function addNODXrecordString(ByRef db As Database, ByRef trans As Transaction, ByVal NODname As String, ByVal XrecordName As String, ByVal XrecordValue As String) As Boolean
        Try
            Dim namedObjects As DBDictionary = trans.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForWrite, False)
            Dim DictNOD As DBDictionary
            Try
                ' DBDictionary.GetAt throws when the key is absent, so the Catch branch below is
                ' the path that creates the sub-dictionary the first time a given NODname is used.
                DictNOD = trans.GetObject(namedObjects.GetAt(NODname), OpenMode.ForWrite)
            Catch
                ' The new dictionary is added to the named objects dictionary first and then
                ' registered with the transaction, so that it has an owner when the transaction
                ' takes it over.
                DictNOD = New DBDictionary
                namedObjects.SetAt(NODname, DictNOD)
                trans.AddNewlyCreatedDBObject(DictNOD, True)
            End Try

            Try
                Dim Newprop As Xrecord
                Newprop = New Xrecord
                ' Only one TypedValue with DXF code 1, a text value, is written, which is the
                ' single value that getNODXrecordString reads back.
                Newprop.Data = New ResultBuffer({New TypedValue(1, XrecordValue)})
                DictNOD.SetAt(XrecordName, Newprop)
                trans.AddNewlyCreatedDBObject(Newprop, True)
            Catch
                Return False
            End Try

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads back the first value of the Xrecord that addNODXrecordString wrote and returns it as
    ''' text. A missing sub-dictionary and a missing Xrecord both yield defaultValue. The named
    ''' objects dictionary itself is opened outside the Try, so a failure there reaches the caller.
    ''' </summary>
    Public Function getNODXrecordString(ByRef db As Database, ByRef trans As Transaction, ByVal NODname As String, ByVal XrecordName As String, ByVal defaultValue As String) As String
        Dim namedObjects As DBDictionary = trans.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead, False)
        Try
            Dim DictNOD As DBDictionary
            DictNOD = trans.GetObject(namedObjects.GetAt(NODname), OpenMode.ForRead)
            Try
                ' Only element 0 of the Xrecord data is read, so any further values in the record
                ' are ignored.
                Return DirectCast(trans.GetObject(DictNOD.GetAt(XrecordName), OpenMode.ForRead), Xrecord).Data.AsArray(0).Value.ToString
            Catch 'there is no Xrecord with that name in the dictionary (haven't been stored yet)
                Return defaultValue
            End Try
        Catch 'there is no NOD dictionary
            Return defaultValue
        End Try
    End Function
#End Region

#Region "DWG manipulations"
    ''' <summary>
    ''' Returns the name unchanged when it holds no character from Path.GetInvalidFileNameChars,
    ''' otherwise StringTable.GetString14(). BuildSheetSet compares the result with GetString14 to
    ''' reject a sheet set name. For example, "A|B" contains '|', which is in the invalid set, so it
    ''' is rejected.
    ''' </summary>
    Private Shared Function checkValidFilename(ByVal name As String) As String
        Dim invalidChars As Char() = Path.GetInvalidFileNameChars
        For Each c As Char In invalidChars
            If name.Contains(c) Then Return StringTable.GetString14()
        Next
        Return name
    End Function

    ''' <summary>
    ''' Read a specified worksheet on a excel workbook object
    ''' </summary>
    ''' <param name="wSh">Excel Worksheet object to read</param>
    ''' <returns>Table of data read from worksheet</returns>
    ''' <remarks></remarks>
    Public Shared Function readSheet(ByVal wSh As ExcelWorksheet, Optional ByVal NoTrim As Boolean = False) As String(,)
        ' Copies the worksheet's used range into a zero-based string grid, so that worksheet cell
        ' (r, c) lands at out(r - 1, c - 1). For example, a used range of 3 rows and 2 columns
        ' gives out(2, 1).
        Dim out(,) As String = Nothing
        Dim lRow As Long = wSh.Dimension.Rows                   'Get the worksheet's rows.
        Dim lCol As Long = wSh.Dimension.Columns                'Get the worksheet's columns.
        ReDim out(lRow - 1, lCol - 1)

        For r As Integer = 1 To lRow
            Dim sheetRow As ExcelRow = wSh.Row(r)
            For c As Integer = 1 To lCol
                ' Text is the cell's formatted display text rather than its raw value, so numbers
                ' and dates arrive exactly as the worksheet shows them.
                Dim value As String = wSh.Cells(r, c).Text
                If value Is Nothing Then value = StringTable.GetString14()
                ' Every cell of a hidden row is replaced by GetString14, so callers treat hidden
                ' rows the same way they treat rows whose cells hold that value.
                If sheetRow.Hidden Then value = StringTable.GetString14()
                ' Settings, custom property and sheet list sheets pass NoTrim True and trim
                ' individual cells themselves. The folder, callout and xref tables use the default
                ' and are trimmed here.
                If Not NoTrim Then value = value.Trim
                out(r - 1, c - 1) = value
            Next
        Next
        Return out
    End Function

    ''' <summary>
    ''' Lists the layouts of a drawing file in upper case, without loading it as a document. A
    ''' layout whose name equals GetString131 exactly is left out. BuildSheetSet and
    ''' setDefaultTemplate upper-case the name they look for before calling Contains on this list.
    ''' </summary>
    Public Shared Function ListLayoutsInDWG(ByVal dwgpath As String) As List(Of String)
        Dim out As New List(Of String)

        ' Database(False, True) creates an empty database with no document, into which the file is
        ' read.
        Using cleardwg As New Database(False, True)
            Try
                ' A read failure is rethrown as a plain System.Exception that carries the drawing
                ' path and the original message.
                cleardwg.ReadDwgFile(dwgpath, FileOpenMode.OpenForReadAndAllShare, False, StringTable.GetString14())
            Catch ae As System.Exception
                Throw New System.Exception(StringTable.GetString130() & dwgpath & StringTable.GetString18() & ae.Message)
            End Try
            ' CloseInput(True) loads all objects and releases the file, so the drawing is not held
            ' open while its layouts are enumerated.
            cleardwg.CloseInput(True)

            Using trans As Transaction = cleardwg.TransactionManager.StartTransaction
                Dim lays As ObjectId = cleardwg.LayoutDictionaryId
                Dim layoutDict As DBDictionary = trans.GetObject(lays, OpenMode.ForRead)
                For Each entry As DBDictionaryEntry In layoutDict
                    Dim layId As ObjectId = entry.Value
                    Dim lay As Layout = trans.GetObject(layId, OpenMode.ForRead)
                    ' This comparison is case-sensitive, while the names that are added are
                    ' upper-cased.
                    If Not lay.LayoutName.Equals(StringTable.GetString131()) Then
                        out.Add(lay.LayoutName.ToUpper)
                    End If
                Next
            End Using
        End Using

        Return out
    End Function

    ''' <summary>
    ''' When this list is not Nothing, MessageBoxShow queues messages into it instead of displaying
    ''' them. MessageboxRelease resets it to Nothing.
    ''' </summary>
    Private Shared message As List(Of String)
    Private Shared duration As List(Of String)
    ''' <summary>
    ''' True while a command-line variant runs. It suppresses every dialog, so the builder takes
    ''' default answers and writes to the command line instead.
    ''' </summary>
    Private Shared prevDialogSuppressedInCode As Boolean
    ''' <summary>
    ''' Holds the text typed at the first prompt of the -PELREDEXSheetSetCreator2 command, or
    ''' GetString143 for -PELREDEXSheetSetCreator. BuildSheetSet lower-cases it and matches it when
    ''' the sheet set file already exists.
    ''' </summary>
    Private Shared existingDstAction As String
    ''' <summary>
    ''' Starts queuing the messages, they will be displayed together by MessageboxRelease.
    ''' </summary>
    Public Shared Sub MessageBoxSuppress()
        ' Creating the list switches MessageBoxShow into queue mode until MessageboxRelease runs.
        ' Calling this again discards anything already queued.
        message = New List(Of String)
        duration = New List(Of String)
    End Sub
    ''' <summary>
    ''' If batchmode is on, messagebox will be queued to be displayed at batch end time
    ''' </summary>
    ''' <param name="message">message to display on the console</param>
    Public Shared Sub MessageBoxShow(ByVal message As String)
        ' When no queue is active, the message is shown at once: as a dialog unless dialogs are
        ' suppressed, and in every case on the active document's command line. An active document
        ' is therefore required here.
        If SSCreator.message Is Nothing Then
            If Not SSCreator.prevDialogSuppressedInCode Then
                WinForms.MessageBox.Show(message, My.Application.Info.ProductName)
            End If
            Dim ed As Editor = AcCoreApp.DocumentManager.MdiActiveDocument.Editor
            ed.WriteMessage(StringTable.GetString18() & message & StringTable.GetString18())
        Else
            SSCreator.message.Add(message)
        End If
    End Sub
    ''' <summary>
    ''' If batchmode is on, a messageboxX will display the message in queue
    ''' </summary>
    Public Shared Sub MessageboxRelease(ByVal Title As String)
        ' With an empty queue nothing is displayed, but the queue is still reset to Nothing below,
        ' so later messages are shown at once again.
        If message IsNot Nothing Then
            If message.Count > 0 Then
                Dim ed As Editor = AcCoreApp.DocumentManager.MdiActiveDocument.Editor
                ' The combined text starts with the title, and each queued message is appended
                ' after a GetString43 separator. This text is what reaches the command line.
                Dim msg As String = Title & StringTable.GetString132()
                For Each mess As String In message
                    msg &= StringTable.GetString43() & mess
                Next

                If Not SSCreator.prevDialogSuppressedInCode Then
                    ' The form shows each queued message as its own line and waits modally. Only
                    ' after it closes is the combined text written to the command line.
                    Dim frmMessages As New frmMessages
                    frmMessages.txText.Lines = SSCreator.message.ToArray
                    frmMessages.Text = My.Application.Info.ProductName & StringTable.GetString133() & Title
                    frmMessages.TopMost = True
                    frmMessages.ShowDialog()
                    ed.WriteMessage(StringTable.GetString18() & msg & StringTable.GetString18())
                Else
                    ' The queue is cleared before the call to MessageBoxShow. Otherwise
                    ' MessageBoxShow would queue the combined text again instead of writing it.
                    ' Because dialogs are suppressed, that call only writes to the command line.
                    message = Nothing
                    MessageBoxShow(msg)
                End If
            End If
            message = Nothing
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Wraps the executing assembly in the Visual Basic AssemblyInfo type, which exposes fields
    ''' such as its title and version.
    ''' </summary>
    Friend Shared Function GetAssemblyInfo() As AssemblyInfo
        Return New AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
    End Function

    ''' <summary>
    ''' CommandFlags.Session runs the command in the application context rather than inside one
    ''' document's command, which matters because the builder may close open drawings and add a new
    ''' document while it runs.
    ''' </summary>
    <CommandMethod("JTBWPLUGINS", "PELREDEXSheetSetCreator", CommandFlags.Session)>
    Public Sub RunSSC()
        Try
            If IsCadVersionUnsupported() Then
                Return
            End If
            ' The dialog variant clears the flag explicitly. The command-line variants reset it
            ' only when BuildSheetSet returns without throwing, so it could still be True from an
            ' earlier failed run.
            prevDialogSuppressedInCode = False
            Dim builder As New SheetSetBuilder
            builder.BuildSheetSet()
        Catch ex As System.Exception
            MessageBoxShow(StringTable.GetString134() & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True after showing an information dialog when ValidCadVersion rejects the running
    ''' version. Every command stops at once in that case.
    ''' </summary>
    Private Function IsCadVersionUnsupported() As Boolean
        If Not ValidCadVersion(25.1) Then
            WinForms.MessageBox.Show(StringTable.GetString135(), StringTable.GetString136(), WinForms.MessageBoxButtons.OK, WinForms.MessageBoxIcon.Asterisk)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Parses the first four characters of the system variable named by GetString137 and accepts
    ''' values up to maxversion. For example, text beginning "25.0" gives 25.0, which is accepted
    ''' against 25.1. Text beginning "26.0" is rejected, and a value that does not parse is also
    ''' rejected.
    ''' </summary>
    Public Shared Function ValidCadVersion(ByVal maxversion As Double) As Boolean
        Dim valid As Boolean = False
        Dim ver As Object = AcCoreApp.GetSystemVariable(StringTable.GetString137())
        Dim verNum As Double
        If ver IsNot Nothing AndAlso Double.TryParse(ver.ToString().Substring(0, 4), verNum) AndAlso verNum <= maxversion Then
            valid = True
        End If
        Return valid
    End Function

    ''' <summary>
    ''' Command-line variant that asks two keyword questions before building. The first answer
    ''' becomes existingDstAction, for the case where the sheet set file already exists. The second
    ''' answer decides whether existing sheet drawings are kept (NoToAll) or replaced (YesToAll).
    ''' </summary>
    <CommandMethod("JTBWPLUGINS", "-PELREDEXSheetSetCreator2", CommandFlags.Session)>
    Public Sub RunSSC_NoDialogs_IfDSTExists()
        Dim ed As Editor = AcCoreApp.DocumentManager.MdiActiveDocument.Editor
        Try
            If IsCadVersionUnsupported() Then
                Return
            End If
            Dim opts As New PromptKeywordOptions(StringTable.GetString138())
            opts.Keywords.Add(StringTable.GetString139())
            opts.Keywords.Add(StringTable.GetString140())
            opts.Keywords.Add(StringTable.GetString95())
            opts.Keywords.Add(StringTable.GetString141())
            opts.AppendKeywordsToMessage = True
            opts.AllowNone = True
            ' Arbitrary input is allowed so that any text reaches existingDstAction unchanged.
            ' BuildSheetSet matches some answers by prefix only.
            opts.AllowArbitraryInput = True
            Dim res As PromptResult = ed.GetKeywords(opts)
            ' PromptStatus.None (plain Enter) is accepted as well as OK, so pressing Enter also
            ' continues the build.
            If res.Status = PromptStatus.OK OrElse res.Status = PromptStatus.None Then
                existingDstAction = res.StringResult
                opts = New PromptKeywordOptions(StringTable.GetString142())
                opts.Keywords.Add(StringTable.GetString139())
                opts.Keywords.Add(StringTable.GetString140())
                opts.AppendKeywordsToMessage = True
                opts.AllowNone = True
                opts.AllowArbitraryInput = True
                res = ed.GetKeywords(opts)
                If res.Status = PromptStatus.OK OrElse res.Status = PromptStatus.None Then
                    prevDialogSuppressedInCode = True
                    Dim builder As New SheetSetBuilder
                    ' Only an answer equal to GetString139 gives NoToAll. Any other answer,
                    ' including plain Enter, gives YesToAll, so existing sheet drawings are
                    ' replaced without asking.
                    If res.StringResult = StringTable.GetString139() Then
                        builder._yesNoToAllChoice = frmMessages.YesNoToAll.NoToAll
                    Else
                        builder._yesNoToAllChoice = frmMessages.YesNoToAll.YesToAll
                    End If
                    builder.BuildSheetSet()
                    prevDialogSuppressedInCode = False
                End If
            End If
        Catch ex As System.Exception
            MessageBoxShow(StringTable.GetString134() & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Command-line variant without prompts. existingDstAction is fixed to GetString143, and
    ''' _yesNoToAllChoice keeps its default No. In CreateSheets that default makes each existing
    ''' sheet drawing be kept and referenced rather than deleted.
    ''' </summary>
    <CommandMethod("JTBWPLUGINS", "-PELREDEXSheetSetCreator", CommandFlags.Session)>
    Public Sub RunSSC_NoDialogs()
        Try
            If IsCadVersionUnsupported() Then
                Return
            End If
            existingDstAction = StringTable.GetString143()
            prevDialogSuppressedInCode = True
            Dim builder As New SheetSetBuilder
            builder.BuildSheetSet()
            prevDialogSuppressedInCode = False
        Catch ex As System.Exception
            MessageBoxShow(StringTable.GetString134() & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a layout, with its entities, plot settings and any named page setup it uses, from
    ''' sourcedata to destdata under destlayoutname. An empty destlayoutname means the source name
    ''' is kept. Returns False only when the source has no layout called layoutname.
    ''' </summary>
    Public Shared Function CopyLayout(ByVal sourcedata As Database, ByVal destdata As Database, ByVal layoutname As String, Optional ByVal destlayoutname As String = "") As Boolean
        If destlayoutname = StringTable.GetString14() Then
            destlayoutname = layoutname
        End If
        Dim result As Boolean
        Using srcTrans As Transaction = sourcedata.TransactionManager.StartTransaction()
            Dim layoutDict As DBDictionary = srcTrans.GetObject(sourcedata.LayoutDictionaryId, OpenMode.ForRead)
            If layoutDict.Contains(layoutname) Then
                Dim srcLayout As Layout
                Dim srcBtr As BlockTableRecord
                Dim ids As ObjectIdCollection
                Dim layId As ObjectId = layoutDict.GetAt(layoutname)
                ' ObjectId.GetObject uses the top transaction of the source database, which is
                ' srcTrans here.
                srcLayout = layId.GetObject(OpenMode.ForRead)
                srcBtr = srcTrans.GetObject(srcLayout.BlockTableRecordId, OpenMode.ForRead)
                ids = New ObjectIdCollection
                ' Every entity id in the source layout's block record is collected so that all of
                ' them are cloned in one call.
                For Each entId As ObjectId In srcBtr
                    ids.Add(entId)
                Next
                Using destTrans As Transaction = destdata.TransactionManager.StartTransaction()
                    Dim bt As BlockTable = destTrans.GetObject(destdata.BlockTableId, OpenMode.ForWrite)
                    Dim destDict As DBDictionary = destTrans.GetObject(destdata.LayoutDictionaryId, OpenMode.ForWrite)
                    Using newBtr As New BlockTableRecord
                        ' The new block record is named GetString144 followed by the layout count
                        ' minus one. For example, a destination with 3 layout entries gives suffix
                        ' 2.
                        newBtr.Name = StringTable.GetString144() & CStr(destDict.Count - 1)
                        bt.Add(newBtr)
                        destTrans.AddNewlyCreatedDBObject(newBtr, True)
                        ' Cloning within one database uses DeepCloneObjects. Across databases
                        ' WblockCloneObjects is used with DuplicateRecordCloning.Ignore, so symbol
                        ' table records that already exist in the destination keep their
                        ' destination definitions.
                        If sourcedata = destdata Then
                            sourcedata.DeepCloneObjects(ids, newBtr.ObjectId, New IdMapping, False)
                        Else
                            sourcedata.WblockCloneObjects(ids, newBtr.ObjectId, New IdMapping, DuplicateRecordCloning.Ignore, False)
                        End If
                        Using newLayout As New Layout
                            newLayout.LayoutName = destlayoutname
                            ' AddToLayoutDictionary links the layout to the new block record,
                            ' which now holds the cloned entities.
                            newLayout.AddToLayoutDictionary(destdata, newBtr.ObjectId)
                            destTrans.AddNewlyCreatedDBObject(newLayout, True)
                            newLayout.CopyFrom(srcLayout)
                            ' The name is set again after CopyFrom so that destlayoutname is the
                            ' name that remains on the copied layout.
                            newLayout.LayoutName = destlayoutname
                            Dim plotDict As DBDictionary = destTrans.GetObject(destdata.PlotSettingsDictionaryId, OpenMode.ForRead)
                            ' A named page setup that the copied layout refers to but the
                            ' destination lacks is recreated, with its settings copied from the
                            ' source's page setup of the same name.
                            If newLayout.PlotSettingsName <> StringTable.GetString14() AndAlso Not plotDict.Contains(newLayout.PlotSettingsName) Then
                                plotDict.UpgradeOpen()
                                Using newPlot As New PlotSettings(newLayout.ModelType)
                                    newPlot.PlotSettingsName = newLayout.PlotSettingsName
                                    newPlot.AddToPlotSettingsDictionary(destdata)
                                    destTrans.AddNewlyCreatedDBObject(newPlot, True)
                                    layId = DirectCast(srcTrans.GetObject(sourcedata.PlotSettingsDictionaryId, OpenMode.ForRead), DBDictionary).GetAt(newLayout.PlotSettingsName)
                                    Dim srcPlot As PlotSettings = layId.GetObject(OpenMode.ForRead)
                                    newPlot.CopyFrom(srcPlot)
                                End Using
                            End If
                        End Using
                    End Using
                    destTrans.Commit()
                End Using
                result = True
            Else
                result = False
            End If
            ' When both databases are the same, destTrans is nested inside srcTrans, and its
            ' changes persist only if the outer transaction commits. Across databases the source
            ' was only read, so its transaction is aborted.
            If sourcedata = destdata Then
                srcTrans.Commit()
            Else
                srcTrans.Abort()
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Carries out one build per instance. The batch fields are filled once by readWorkbook. The
    ''' per-page fields are overwritten for every sheet row by CreateSheets and read by
    ''' AddSheetToSet.
    ''' </summary>
    Private Class SheetSetBuilder
        Private sset As Sheetset
        ''' <summary>
        ''' The answer reused for each existing sheet drawing in CreateSheets. The commands can
        ''' preset YesToAll or NoToAll, and the overwrite dialog stores whatever is chosen there.
        ''' </summary>
        Public _yesNoToAllChoice As frmMessages.YesNoToAll = frmMessages.YesNoToAll.No
        Private ed As Editor 'entire batch properties
        Private subPrjname As String = StringTable.GetString14()
        Private sheetSetName As String = StringTable.GetString14()
        Private sheetSetFolder As String = StringTable.GetString14()
        Private newSSFolder As Boolean = False
        Private templateDWT As String = StringTable.GetString14()
        Private Phase As String = StringTable.GetString14()
        Private Prjtitle As String = StringTable.GetString14()
        Private Author As String = StringTable.GetString14()
        Private SSFDescription As String = StringTable.GetString14()
        Private labelblockrelpath As String = StringTable.GetString14()
        Private isReadOnly As Boolean = False
        ''' <summary>
        ''' custprops and sheetcustprops are two-column arrays: column 0 holds the property name and
        ''' column 1 the value, with blanks already replaced by UseStyle.
        ''' </summary>
        Private custprops As String(,) = Nothing
        Private sheetcustprops As String(,) = Nothing
        ''' <summary>
        ''' The whole sheet list worksheet as read by readSheet. Row 0 holds the column headers, and
        ''' each later row describes one sheet or subset.
        ''' </summary>
        Private XlsContent(,) As String = Nothing
        Private pageSetupOverrides As String = StringTable.GetString14()
        Private FieldNumber As String = StringTable.GetString14()
        Private FieldNumberLabel As String = StringTable.GetString14()
        ''' <summary>
        ''' Starts as an empty array so that the folder loops in BuildSheetSet do nothing when the
        ''' workbook has no folder worksheet.
        ''' </summary>
        Private custompropfolder As String() = {}
        ''' <summary>
        ''' Stays Nothing when the callout worksheet is absent. Each use checks for Nothing first.
        ''' Column 0 holds the block file and column 1 the block name.
        ''' </summary>
        Private CalloutBlocks As String(,) = Nothing
        ''' <summary>
        ''' Substrings that must not appear in sheet numbers, titles, file names or subset names.
        ''' hasNoFixedKeyword exempts the GetString77 entry for subset names, because the builder
        ''' also uses that string between folder and file names.
        ''' </summary>
        Private fixedKeywords As List(Of String) = New List(Of String)({StringTable.GetString152(), StringTable.GetString77(), StringTable.GetString109(), StringTable.GetString153(), StringTable.GetString154(), StringTable.GetString155(), StringTable.GetString147(), StringTable.GetString156(), StringTable.GetString157(), StringTable.GetString158(), StringTable.GetString159(), StringTable.GetString160()})
        Private xrefs As List(Of Xref)
        ''' <summary>
        ''' Maps each lower-cased sheet drawing path to the xref tags collected for it from all
        ''' rows, joined by GetString2. ApplyXrefs consumes it once all sheets exist.
        ''' </summary>
        Private dwgXrefTags As Dictionary(Of String, String)
        Private filename As String = StringTable.GetString14()
        Private defaultLayoutName As String = StringTable.GetString14()
        ''' <summary>
        ''' Holds the drawing path of each sheet added during this run. The same path prefixed with
        ''' GetString288 marks an existing drawing that was kept and must not be replaced.
        ''' </summary>
        Private createdSheets As New List(Of String)
        '-------- Per Page Values
        Private sheetNum As String = StringTable.GetString14()
        Private sheetTitle As String = StringTable.GetString14()
        Private sheetFileName As String = StringTable.GetString14()
        Private sheetDescription As String = StringTable.GetString14()
        Private SheetLayoutTmplLayout As String = StringTable.GetString14() 'on page : name of layout
        Private SheetLayoutTmplDWT As String = StringTable.GetString14() 'on page : dwt file for layout
        Private subsetName As String = StringTable.GetString14() 'name of the subset
        Private xrefTags As String = StringTable.GetString14()
        Private sheetLayoutName As String = StringTable.GetString14()
        Private revisionNumber As String = StringTable.GetString14()
        Private revisionDate As String = StringTable.GetString14()
        Private issuePurpose As String = StringTable.GetString14()
        Private category As String = StringTable.GetString14()
        Private rowcustprops As String(,) = Nothing
        Private UseStyle As String = StringTable.GetString14()
        Private currentConsoleProgress As ProgressionBarX
        ''' <summary>
        ''' The workbook's folder. checkValidPath resolves relative paths against it, and some
        ''' settings use it directly as a default folder.
        ''' </summary>
        Private DWGDirectory As String

        ''' <summary>
        ''' Writes one of two command-line messages depending on
        ''' StartUp_Class_1.mLicense.IsPurchaseTrial. It is called only when purchasedNOpartner is
        ''' set.
        ''' </summary>
        Private Sub TrialDialogIfNeeded(ByVal ed As Editor)
            If StartUp_Class_1.mLicense.IsPurchaseTrial Then
                ed.WriteMessage(StringTable.GetString161())
            Else
                ed.WriteMessage(StringTable.GetString162())
            End If
        End Sub

        ''' <summary>
        ''' Runs the whole build. It gets the workbook path, reads and validates it, prepares the
        ''' sheet set file, creates sheets, attaches xrefs, adds sheet-set-level items, merges with
        ''' an earlier file when asked, and finally opens the result. Each Exit Try still reaches
        ''' the closing of the progress form and the release of queued messages at the end.
        ''' </summary>
        Public Sub BuildSheetSet()
            sset = New Sheetset()
            Dim purchasedPartner As Boolean = False
            Dim purchasedNOpartner As Boolean = False

            ' Both flags are tested right after this call. If neither is set, the build stops
            ' before any prompt or file access.
            StartUp_Class_1.A(purchasedPartner, purchasedNOpartner)

            ed = AcCoreApp.DocumentManager.MdiActiveDocument.Editor
            Dim prFileName As PromptResult
            Dim options As PromptStringOptions = New PromptStringOptions(StringTable.GetString163())
            If Not purchasedPartner AndAlso Not purchasedNOpartner Then
                ed.WriteMessage(StringTable.GetString164())
                Exit Sub
            End If
            If purchasedNOpartner Then
                Me.TrialDialogIfNeeded(ed)
            End If
            Try
                Dim xlsFileName As String
                ' Command-line mode asks for the path as a string, with AllowSpaces so that a path
                ' containing spaces is one answer. Cancelling, or giving a path that does not
                ' exist, ends the build without further steps.
                If SSCreator.prevDialogSuppressedInCode Then
                    options.AllowSpaces = True
                    prFileName = ed.GetString(options)
                    If prFileName.Status = PromptStatus.Cancel Then
                        Exit Try
                    End If
                    xlsFileName = prFileName.StringResult.Trim
                    If Not File.Exists(xlsFileName) Then
                        ed.WriteMessage(StringTable.GetString165())
                        Exit Try
                    End If
                Else
                    Dim FD As WinForms.OpenFileDialog
                    FD = New WinForms.OpenFileDialog
                    FD.Title = StringTable.GetString166()
                    FD.Filter = StringTable.GetString167()
                    FD.ValidateNames = False
                    If FD.ShowDialog() = WinForms.DialogResult.OK Then
                        xlsFileName = FD.FileName
                    Else
                        Exit Try
                    End If
                End If
                ' This must be set before readWorkbook, because checkValidPath resolves every
                ' relative path read from the workbook against this folder.
                DWGDirectory = Path.GetDirectoryName(xlsFileName)

                ' The progress form is shown modeless, so the build keeps running while
                ' updateProgress refreshes it. Cancel is disabled on it.
                currentConsoleProgress = New ProgressionBarX(Nothing)
                currentConsoleProgress.DisableCancel = True
                AcApp.ShowModelessDialog(currentConsoleProgress.DisplayForm)

                Me.updateProgress(1, StringTable.GetString168(), False)
                Me.updateProgress(5, StringTable.GetString169(), False)

                Dim msg As String = StringTable.GetString14()
                Dim errmsg As String = StringTable.GetString14()
                Dim readFailed As Boolean = False
                Try
                    ' Worksheets that are missing are recorded in errmsg. They stop the build below,
                    ' prefixed to the message of any other check that also fails.
                    Me.readWorkbook(xlsFileName, errmsg)
                Catch ex As System.Exception
                    MessageBoxShow(StringTable.GetString170() & ex.Message)
                    readFailed = True
                End Try
                ' A workbook that could not be read at all stops the build. Its error was already
                ' reported through MessageBoxShow.
                If readFailed Then Exit Try

                ' Each check appends its own text to msg instead of stopping, so a single report
                ' can list every problem found in the settings.
                If Me.subPrjname = StringTable.GetString14() Then
                    msg = msg & StringTable.GetString171()
                ElseIf SSCreator.checkValidFilename(Me.subPrjname) = StringTable.GetString14() Then
                    msg = msg & StringTable.GetString172()
                End If

                If Me.sheetSetFolder = StringTable.GetString14() Then
                    msg = msg & StringTable.GetString173()
                ElseIf Me.sheetSetFolder = StringTable.GetString149() Then
                    Me.sheetSetFolder = Me.DWGDirectory
                ElseIf Not Directory.Exists(Me.sheetSetFolder) Then
                    ' A missing sheet set folder is created without asking in command-line mode.
                    ' With dialogs, the user is asked first, and refusing is reported as an error.
                    If SSCreator.prevDialogSuppressedInCode OrElse MsgBox(StringTable.GetString174() & Me.sheetSetFolder, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Try
                            Directory.CreateDirectory(Me.sheetSetFolder)
                        Catch ae As System.Exception
                            msg = msg & StringTable.GetString175()
                        End Try
                    Else
                        msg = msg & StringTable.GetString176()
                    End If
                End If

                ' The template drawing named in the settings must exist, because its layouts are
                ' listed and it becomes the sheet set's default template.
                If Me.filename = StringTable.GetString14() Then
                    msg = msg & StringTable.GetString177()
                ElseIf Not File.Exists(Me.filename) Then
                    msg = msg & StringTable.GetString178()
                End If

                If Me.labelblockrelpath = StringTable.GetString14() Then
                    msg = msg & StringTable.GetString179()
                ElseIf Not Directory.Exists(Me.labelblockrelpath) Then
                    If SSCreator.prevDialogSuppressedInCode OrElse MsgBox(StringTable.GetString180() & Me.labelblockrelpath, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Try
                            Directory.CreateDirectory(Me.labelblockrelpath)
                        Catch ae As System.Exception
                            msg = msg & StringTable.GetString181()
                        End Try
                    Else
                        msg = msg & StringTable.GetString182()
                    End If
                End If

                ' The field number file is optional and is checked only when the setting has a
                ' value different from GetString14.
                If Me.FieldNumber <> StringTable.GetString14() Then If Not File.Exists(Me.FieldNumber) Then msg = msg & StringTable.GetString183()
                For Each cpf As String In Me.custompropfolder
                    If cpf <> StringTable.GetString14() AndAlso Not Directory.Exists(cpf) Then
                        msg &= StringTable.GetString184() & cpf
                    End If
                Next

                ' Only column 0, the block file path, is checked. An entry equal to GetString14 is
                ' skipped here and again when the callout blocks are added.
                If Not (Me.CalloutBlocks Is Nothing) Then
                    Dim lw As Integer = Me.CalloutBlocks.GetLowerBound(0)
                    Dim up As Integer = Me.CalloutBlocks.GetUpperBound(0)
                    For i As Integer = lw To up
                        Dim blockFile As String = Me.CalloutBlocks(i, 0)
                        If blockFile <> StringTable.GetString14() AndAlso Not File.Exists(blockFile) Then
                            msg = msg & StringTable.GetString185() & blockFile
                        End If
                    Next
                End If

                If msg <> StringTable.GetString14() OrElse errmsg <> StringTable.GetString14() Then
                    ' Missing-worksheet errors come first, joined to the other errors by
                    ' GetString186 only when both exist. For example, errmsg "X" with msg "Y"
                    ' gives "X", then GetString186, then "Y"; with msg equal to GetString14 the
                    ' result is "X" alone.
                    If errmsg <> StringTable.GetString14() Then msg = errmsg & If(msg = StringTable.GetString14(), msg, StringTable.GetString186() & msg)
                    ed.WriteMessage(StringTable.GetString187() & msg & StringTable.GetString18())
                    If Not SSCreator.prevDialogSuppressedInCode Then MsgBox(StringTable.GetString188() & msg, MsgBoxStyle.Critical)
                    Exit Try
                End If

                ' When the name ends with GetString189 (compared in upper case), its last four
                ' characters are removed, so that suffix is not repeated when GetString105 is
                ' appended below.
                If Me.subPrjname.ToUpper.EndsWith(StringTable.GetString189()) Then
                    Me.subPrjname = Me.subPrjname.Remove(Me.subPrjname.Length - 4, 4)
                End If
                ' A trailing GetString77 is removed, because the paths below append GetString77
                ' themselves before the file name.
                If Me.sheetSetFolder.Last = StringTable.GetString77() Then
                    Me.sheetSetFolder = Me.sheetSetFolder.Substring(0, Me.sheetSetFolder.Length - 1)
                End If

                Dim existing As Boolean = False
                Dim SheetSetFilename As String = StringTable.GetString14()
                Dim ssfpath As String = Nothing
                Dim backupSSF As String = Nothing
                Dim filesetpath As String = Me.sheetSetFolder & StringTable.GetString77() & Me.subPrjname & StringTable.GetString105()
                ' An existing sheet set file leads to one of four outcomes: abort, overwrite, back
                ' it up and merge it back after rebuilding, or build under a new numbered name and
                ' merge that into the original. The backup and new-name searches both start at 2.
                If File.Exists(filesetpath) Then 'ask to overwrite or not
                    existing = False
                    If SSCreator.prevDialogSuppressedInCode Then
                        ' The answer is lower-cased once, so each comparison below is made against
                        ' lower-case text. Two outcomes match by prefix and one by exact text.
                        SSCreator.existingDstAction = SSCreator.existingDstAction.ToLower
                        If SSCreator.existingDstAction.StartsWith(StringTable.GetString190()) Then
                            Throw New Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.FileAccessErr, StringTable.GetString194())
                        ElseIf SSCreator.existingDstAction = StringTable.GetString191() Then
                            existing = True
                            ssfpath = filesetpath
                            Dim number As Integer = 1
                            Do
                                number += 1
                                backupSSF = Me.sheetSetFolder & StringTable.GetString77() & Me.subPrjname & number.ToString & StringTable.GetString105()
                            Loop While File.Exists(backupSSF)
                            File.Copy(filesetpath, backupSSF)
                        ElseIf SSCreator.existingDstAction.StartsWith(StringTable.GetString192()) Then
                            existing = True
                            ssfpath = filesetpath
                            Dim number As Integer = 1
                            Do
                                number += 1
                                filesetpath = Me.sheetSetFolder & StringTable.GetString77() & Me.subPrjname & number.ToString & StringTable.GetString105()
                            Loop While File.Exists(filesetpath)
                            Me.subPrjname = Me.subPrjname & number.ToString
                        Else
                            ssfpath = filesetpath
                        End If
                    Else
                        Dim fSSE As New frmSheetSetExists 'ask for overwrite
                        ' The dialog text contains the GetString193 placeholder, which is replaced
                        ' with the full path of the existing file.
                        fSSE.lbMessage.Text = fSSE.lbMessage.Text.Replace(StringTable.GetString193(), filesetpath)
                        Dim choice As WinForms.DialogResult
                        choice = AcApp.ShowModalDialog(fSSE)
                        ' The dialog buttons map onto the same outcomes as the command-line
                        ' keywords: cmdOverwrite overwrites, cmdMerge builds under a new numbered
                        ' name, and cmdMerge2 backs up and merges. Any other result aborts.
                        If choice = fSSE.cmdOverwrite.DialogResult Then
                            ssfpath = filesetpath
                        ElseIf choice = fSSE.cmdMerge.DialogResult Then
                            existing = True
                            ssfpath = filesetpath
                            Dim number As Integer = 1
                            Do
                                number += 1
                                filesetpath = Me.sheetSetFolder & StringTable.GetString77() & Me.subPrjname & number.ToString & StringTable.GetString105()
                            Loop While File.Exists(filesetpath)
                            Me.subPrjname = Me.subPrjname & number.ToString
                        ElseIf choice = fSSE.cmdMerge2.DialogResult Then
                            existing = True
                            ssfpath = filesetpath
                            Dim number As Integer = 1
                            Do
                                number += 1
                                backupSSF = Me.sheetSetFolder & StringTable.GetString77() & Me.subPrjname & number.ToString & StringTable.GetString105()
                            Loop While File.Exists(backupSSF)
                            File.Copy(filesetpath, backupSSF)
                        Else
                            Throw New Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.FileAccessErr, StringTable.GetString194())
                        End If
                    End If
                End If

                Dim LayoutsInTemplate As List(Of String) = ListLayoutsInDWG(Me.filename)
                ' The default layout must exist in the template drawing. Both sides are compared
                ' in upper case because ListLayoutsInDWG returns upper-case names.
                If Not LayoutsInTemplate.Contains(Me.defaultLayoutName.ToUpper) Then
                    Dim layoutIndex As Integer
                    ' Without dialogs, the first layout found in the template replaces the missing
                    ' default layout name.
                    If SSCreator.prevDialogSuppressedInCode Then
                        layoutIndex = 0
                        Me.defaultLayoutName = LayoutsInTemplate(layoutIndex)
                    Else
                        Dim layoutPrompt As String = StringTable.GetString195() & Me.defaultLayoutName & StringTable.GetString196() & Me.filename & StringTable.GetString197()
                        Do
                            ' PromptSelectLayout returns the typed number minus one. With three
                            ' layouts, typing 2 gives index 1. Typing 5 gives 4, which repeats the
                            ' prompt. Typing 0, text, or cancelling gives -1, which aborts the
                            ' build.
                            layoutIndex = Me.PromptSelectLayout(LayoutsInTemplate, layoutPrompt)
                            If layoutIndex < 0 Then Throw New Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.FileAccessErr, StringTable.GetString198())
                            If layoutIndex < LayoutsInTemplate.Count Then Exit Do
                            ' The GetString200 prefix is added only once, however often an
                            ' out-of-range number is entered.
                            If Not layoutPrompt.Contains(StringTable.GetString199()) Then layoutPrompt = StringTable.GetString200() & layoutPrompt
                        Loop
                        Me.defaultLayoutName = LayoutsInTemplate(layoutIndex)
                    End If
                End If

                Me.updateProgress(10, StringTable.GetString201(), False)

                ' The target file has to be gone before CreateSheetSet runs, so it is unlocked and
                ' deleted, together with the companion file ending in GetString202. Delete errors
                ' are ignored, but a file that still exists aborts the build. In the new-name case
                ' the numbered target does not exist yet, so nothing is deleted.
                If File.Exists(filesetpath) Then
                    DSTvsXML.UnlockDstFile(filesetpath)
                    Try
                        File.Delete(Me.sheetSetFolder & StringTable.GetString77() & Me.subPrjname & StringTable.GetString105())
                        File.Delete(Me.sheetSetFolder & StringTable.GetString77() & Me.subPrjname & StringTable.GetString202())
                    Catch
                    End Try
                    If File.Exists(filesetpath) Then Throw New Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.FileAccessErr, StringTable.GetString203())
                End If

                Me.sset.CreateSheetSet(Me.subPrjname, Me.sheetSetFolder, Me.sheetSetName, Me.SSFDescription, Me.Prjtitle, Me.Phase, Me.Author, Me.templateDWT, Path.GetFileName(Me.filename), Path.GetDirectoryName(Me.filename), Me.defaultLayoutName, Me.labelblockrelpath, Me.pageSetupOverrides)

                ' If creating the set in the folder failed, a second attempt passes a numbered
                ' file path instead, starting at 1. If that also fails, the build ends here,
                ' before message queuing starts. A temporary file made this way is copied onto
                ' filesetpath near the end.
                If Me.sset.GetSheetSet Is Nothing Then
                    Dim number As Integer = 0
                    Do
                        number += 1
                        SheetSetFilename = Me.sheetSetFolder & StringTable.GetString77() & Me.subPrjname & number.ToString & StringTable.GetString105()
                    Loop While File.Exists(SheetSetFilename)
                    Me.sset.CreateSheetSet(Me.subPrjname, SheetSetFilename, Me.sheetSetName, Me.SSFDescription, Me.Prjtitle, Me.Phase, Me.Author, Me.templateDWT, Path.GetFileName(Me.filename), Path.GetDirectoryName(Me.filename), Me.defaultLayoutName, Me.labelblockrelpath, Me.pageSetupOverrides)
                    If Me.sset.GetSheetSet Is Nothing Then
                        If SSCreator.prevDialogSuppressedInCode Then
                            ed.WriteMessage(StringTable.GetString204())
                        Else
                            MsgBox(StringTable.GetString205(), MsgBoxStyle.Critical)
                        End If
                        Me.updateProgress(10, StringTable.GetString14(), True)
                        Exit Sub
                    End If
                End If
                Me.sset.NewSheetLocatesInSubSetFolder = Me.newSSFolder

                ' Definitions of the per-sheet custom properties are added with no component.
                ' Failures are queued and then shown as one list titled by GetString206.
                MessageBoxSuppress()
                For i As Integer = 0 To Me.sheetcustprops.GetUpperBound(0)
                    Try
                        Me.sset.AddCustomProperty(Me.sheetcustprops(i, 0), Me.sheetcustprops(i, 1), Nothing, PropertyFlags.CUSTOM_SHEET_PROP)
                    Catch ae As Autodesk.AutoCAD.Runtime.Exception
                        MessageBoxShow(Me.sheetcustprops(i, 0) & StringTable.GetString124() & ae.Message)
                    End Try
                Next
                MessageboxRelease(StringTable.GetString206())

                Me.updateProgress(15, StringTable.GetString207(), False)
                '---------------------------- EACH LOOP
                Dim subsetdwg As IAcSmSubset = Nothing
                Dim checkedTemplates As New List(Of String)
                Dim sheetCount As Integer = 0
                MessageBoxSuppress()
                ' The upper bound of the first dimension equals the number of data rows, because
                ' row 0 holds the headers. For example, headers plus 12 rows give 12. CreateSheets
                ' lowers this count for rows that are not sheets.
                Dim itemCount As Integer = Me.XlsContent.GetUpperBound(0) 'count of items to update

                ' All names are checked before any sheet is created, so one bad value stops the
                ' build without leaving a partly built set.
                If Not Me.CheckSheetNames() Then Exit Try
                ' CreateSheets returns False only when the user cancels at an overwrite question.
                ' The remaining steps are then skipped.
                If Not Me.CreateSheets(itemCount, sheetCount, subsetdwg, checkedTemplates, purchasedPartner, purchasedNOpartner) Then
                    SSCreator.MessageboxRelease(StringTable.GetString222())
                    Exit Sub
                End If

                ' Xrefs are attached only after every row is processed, so each drawing is opened
                ' once with all tags collected from its rows.
                Me.ApplyXrefs()

                Me.updateProgress(90, StringTable.GetString208(), False)
                For i As Integer = 0 To Me.custprops.GetUpperBound(0)
                    Try
                        ' A sheet set property whose value equals GetString209 receives the sheet
                        ' counter from CreateSheets instead. For example, after 12 counted rows it
                        ' is set to "12".
                        If Me.custprops(i, 1) = StringTable.GetString209() Then
                            Me.sset.AddCustomProperty(Me.custprops(i, 0), CStr(sheetCount), Nothing, PropertyFlags.CUSTOM_SHEETSET_PROP)
                        Else
                            Me.sset.AddCustomProperty(Me.custprops(i, 0), Me.custprops(i, 1), Nothing, PropertyFlags.CUSTOM_SHEETSET_PROP)
                        End If
                    Catch ae As Autodesk.AutoCAD.Runtime.Exception
                        If SSCreator.prevDialogSuppressedInCode Then
                            ed.WriteMessage(StringTable.GetString210() & Me.custprops(i, 0) & StringTable.GetString211() & ae.Message & StringTable.GetString18())
                        Else
                            MsgBox(StringTable.GetString210() & Me.custprops(i, 0) & StringTable.GetString211() & ae.Message, MsgBoxStyle.Critical)
                        End If
                    End Try
                Next

                Me.updateProgress(95, StringTable.GetString212(), False)
                If Me.FieldNumber <> StringTable.GetString14() Then
                    Me.sset.AddLabelBlock(Me.FieldNumberLabel, Me.FieldNumber)
                End If
                If Me.custompropfolder.GetLength(0) <> 0 Then
                    For Each f As String In Me.custompropfolder
                        Me.sset.AddResourceFileLocation(f)
                    Next
                End If
                If Not (Me.CalloutBlocks Is Nothing) Then
                    Dim lw As Integer = Me.CalloutBlocks.GetLowerBound(0)
                    Dim up As Integer = Me.CalloutBlocks.GetUpperBound(0)
                    Dim i As Integer
                    For i = lw To up
                        Dim blockFile As String = Me.CalloutBlocks(i, 0)
                        Dim blockName As String = Me.CalloutBlocks(i, 1)
                        If blockFile <> StringTable.GetString14() Then Me.sset.AddCalloutBlock(blockName, blockFile)
                    Next
                End If

                ' When the second CreateSheetSet attempt was needed, its numbered file is copied
                ' over the intended path and then deleted. If the copy fails, ssfpath points at
                ' the numbered file so that the final step opens it.
                If SheetSetFilename <> StringTable.GetString14() Then
                    Try
                        File.Copy(SheetSetFilename, filesetpath, True)
                        Try
                            File.Delete(SheetSetFilename)
                        Catch ex3 As System.Exception
                            If File.Exists(SheetSetFilename) Then MessageBoxShow(StringTable.GetString213() & SheetSetFilename)
                        End Try
                    Catch ex As System.Exception
                        MessageBoxShow(StringTable.GetString214() & SheetSetFilename)
                        ssfpath = SheetSetFilename
                    End Try
                End If

                ' Merge step. In the backup case the rebuilt file is passed first and the backup
                ' in the array. In the new-name case the original file is passed first and the
                ' newly built numbered file in the array. The file given in the array is then
                ' cleaned up and deleted.
                If existing Then 'clean up
                    Me.updateProgress(100, StringTable.GetString215(), True)
                    Dim mergeMessages As String = StringTable.GetString14()
                    Dim fileforclean As String
                    If Not String.IsNullOrEmpty(backupSSF) Then
                        fileforclean = backupSSF
                        If Not DstXmlSync.XmlMerger.ConvertDstFiles(filesetpath, New String() {backupSSF}, mergeMessages) Then
                            MessageBoxShow(mergeMessages)
                        End If
                    Else
                        fileforclean = filesetpath
                        If Not DstXmlSync.XmlMerger.ConvertDstFiles(ssfpath, New String() {filesetpath}, mergeMessages) Then
                            MessageBoxShow(mergeMessages)
                        End If
                    End If
                    Try
                        Me.sset.CleanUp(StringTable.GetString216() & fileforclean)
                        File.Delete(fileforclean)
                    Catch ex As System.Exception
                        MessageBoxShow(ex.Message)
                    End Try
                    If File.Exists(fileforclean) Then MessageBoxShow(StringTable.GetString213() & fileforclean)
                End If
                Me.updateProgress(100, StringTable.GetString217(), True)
                AcCoreApp.UpdateScreen()
                ' ssfpath is still empty when no sheet set file existed beforehand, so the newly
                ' written file is the one that gets opened.
                If String.IsNullOrEmpty(ssfpath) Then
                    ssfpath = filesetpath
                End If
                ' The resulting sheet set is opened by sending a command string to the active
                ' document, with each GetString77 in the path replaced by GetString109.
                AcCoreApp.DocumentManager.MdiActiveDocument.SendStringToExecute(StringTable.GetString218() & ssfpath.Replace(StringTable.GetString77(), StringTable.GetString109()) & StringTable.GetString219(), True, False, False)
            Catch ae As Autodesk.AutoCAD.Runtime.Exception
                If SSCreator.prevDialogSuppressedInCode Then
                    ed.WriteMessage(StringTable.GetString220() & ae.Message & StringTable.GetString18())
                Else
                    MsgBox(StringTable.GetString220() & ae.Message, MsgBoxStyle.Critical)
                End If
                Me.updateProgress(100, StringTable.GetString221(), True)
            End Try
            ' This closes the progress form on paths that left the Try early. It runs only if the
            ' form was created.
            If Not Me.currentConsoleProgress Is Nothing Then Me.updateProgress(100, StringTable.GetString14(), True)
            ' Everything still queued is shown here, including the results of the sheet loop and
            ' any merge or clean-up messages.
            SSCreator.MessageboxRelease(StringTable.GetString222())
        End Sub

        ''' <summary>
        ''' Returns False as soon as name contains any fixed keyword. In PathMode the GetString77
        ''' keyword is allowed, so a subset name containing only that keyword passes.
        ''' </summary>
        Private Function hasNoFixedKeyword(ByVal name As String, Optional PathMode As Boolean = False) As Boolean
            Dim isAllowed As Boolean
            For Each keyword As String In Me.fixedKeywords
                isAllowed = False
                If PathMode AndAlso keyword = StringTable.GetString77() Then
                    isAllowed = True
                End If
                If Not isAllowed AndAlso name.Contains(keyword) Then
                    Return False 'if we have an invalid value in name
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Checks the sheet number, title, file name and subset columns of each data row, found by
        ''' their upper-case headers. Every offending value is collected and reported in one
        ''' message, and False is returned so that no sheet is created.
        ''' </summary>
        Private Function CheckSheetNames() As Boolean
            Dim rep As String = StringTable.GetString14()
            Dim rowSubsetName, rowSheetNum, rowSheetTitle, rowSheetFile As String
            For rowIndex As Integer = Me.XlsContent.GetLowerBound(0) + 1 To Me.XlsContent.GetUpperBound(0)
                rowSubsetName = StringTable.GetString14()
                rowSheetNum = StringTable.GetString14()
                rowSheetTitle = StringTable.GetString14()
                rowSheetFile = StringTable.GetString14()
                ReDim rowcustprops(XlsContent.GetUpperBound(1), 1)

                For colIndex As Integer = Me.XlsContent.GetLowerBound(1) To Me.XlsContent.GetUpperBound(1)
                    Dim currentVariableName As String = XlsContent(0, colIndex).Trim.ToUpper
                    Select Case currentVariableName
                        Case StringTable.GetString223()
                            rowSheetNum = XlsContent(rowIndex, colIndex).Trim
                        Case StringTable.GetString224()
                            rowSheetTitle = XlsContent(rowIndex, colIndex).Trim
                        Case StringTable.GetString225()
                            rowSheetFile = XlsContent(rowIndex, colIndex).Trim
                        Case StringTable.GetString226()
                            rowSubsetName = XlsContent(rowIndex, colIndex).Trim
                    End Select
                Next

                ' Number, title and file name are checked strictly, while the subset name uses
                ' PathMode below.
                Dim names() As String = {rowSheetNum, rowSheetTitle, rowSheetFile}
                For Each name As String In names
                    If Not hasNoFixedKeyword(name, False) Then
                        rep = rep & StringTable.GetString18() & name
                    End If
                Next
                If Not hasNoFixedKeyword(rowSubsetName, True) Then
                    rep = rep & StringTable.GetString18() & rowSubsetName
                End If
            Next
            If rep <> StringTable.GetString14() Then
                MessageBoxShow(StringTable.GetString228() & rep)
                MessageBoxShow(StringTable.GetString229())
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Reads every recognised worksheet, selected by its lower-case name, into builder fields.
        ''' Missing required sheets are reported through errmsg. Worksheets are processed in
        ''' workbook order, so blank property values take whatever UseStyle holds when their sheet
        ''' is read.
        ''' </summary>
        Private Sub readWorkbook(ByVal workbookPath As String, ByRef errmsg As String)
            Dim getSettingsSheet As Boolean = False
            Dim getXlsList As Boolean = False
            Dim getCustomProperty As Boolean = False
            Dim getSheetCustomProperty As Boolean = False
            Dim workbookFile As FileInfo = New FileInfo(workbookPath)
            ' FileShare.ReadWrite lets the workbook be read while another program still has it
            ' open for editing.
            Using xlsStream As FileStream = workbookFile.Open(FileMode.Open, FileAccess.Read, FileShare.ReadWrite), XlsPackage As New ExcelPackage(xlsStream)
                Dim doc As ExcelWorkbook = XlsPackage.Workbook
                Dim cellPath As String = StringTable.GetString14()
                Try
                    For Each wSh As ExcelWorksheet In doc.Worksheets
                        Dim content(,) As String = Nothing
                        Select Case wSh.Name.ToLower
                            Case StringTable.GetString230()
                                getSettingsSheet = True
                                content = readSheet(wSh, True)
                                For j As Integer = content.GetLowerBound(0) To content.GetUpperBound(0)
                                    ' Settings rows are name/value pairs: the name in column 0 is
                                    ' matched in lower case, and the value in column 1 is trimmed
                                    ' separately.
                                    Dim varname As String = content(j, 0).Trim.ToLower
                                    Select Case varname
                                        Case StringTable.GetString237()
                                            subPrjname = content(j, 1).Trim
                                        Case StringTable.GetString238()
                                            sheetSetName = content(j, 1).Trim
                                        Case StringTable.GetString239()
                                            sheetSetFolder = content(j, 1).Trim
                                            checkValidPath(sheetSetFolder, False)
                                        Case StringTable.GetString240()
                                            ' A flag is True only when the trimmed, upper-cased
                                            ' value equals GetString254. Any other text, blank
                                            ' included, gives False.
                                            newSSFolder = content(j, 1).Trim.ToUpper = StringTable.GetString254()
                                        Case StringTable.GetString241()
                                            templateDWT = content(j, 1).Trim
                                        Case StringTable.GetString242()
                                            Phase = content(j, 1).Trim
                                        Case StringTable.GetString243()
                                            Prjtitle = content(j, 1).Trim
                                        Case StringTable.GetString244()
                                            Author = content(j, 1).Trim
                                        Case StringTable.GetString245()
                                            SSFDescription = content(j, 1).Trim
                                        Case StringTable.GetString246()
                                            labelblockrelpath = content(j, 1).Trim
                                            checkValidPath(labelblockrelpath, False)
                                        Case StringTable.GetString247()
                                            filename = content(j, 1).Trim
                                            checkValidPath(filename, False)
                                        Case StringTable.GetString248()
                                            defaultLayoutName = content(j, 1).Trim
                                        Case StringTable.GetString249()
                                            isReadOnly = content(j, 1).Trim.ToUpper = StringTable.GetString254()
                                        Case StringTable.GetString250()
                                            FieldNumber = content(j, 1).Trim
                                            checkValidPath(FieldNumber, False)
                                        Case StringTable.GetString251()
                                            pageSetupOverrides = content(j, 1).Trim
                                            checkValidPath(pageSetupOverrides, False)
                                        Case StringTable.GetString252()
                                            FieldNumberLabel = content(j, 1).Trim
                                        Case StringTable.GetString253()
                                            ' UseStyle keeps its untrimmed text. When its
                                            ' upper-case form matches the GetString255 pattern, it
                                            ' is replaced by GetString256.
                                            UseStyle = content(j, 1)
                                            If UseStyle.ToUpper Like StringTable.GetString255() Then
                                                UseStyle = StringTable.GetString256()
                                            End If
                                    End Select
                                Next
                            Case StringTable.GetString231()
                                getCustomProperty = True
                                content = readSheet(wSh, True)
                                ' The header row is dropped, so worksheet data row i1 goes to
                                ' index i1 - 1. For example, a header plus 3 rows gives
                                ' custprops(2, 1), filled from rows 1 to 3.
                                ReDim custprops(content.GetUpperBound(0) - 1, 1)
                                For i1 As Integer = content.GetLowerBound(0) + 1 To content.GetUpperBound(0)
                                    custprops(i1 - 1, 0) = content(i1, 0).Trim
                                    ' A blank value, tested after TrimEnd, takes the UseStyle
                                    ' default. Non-blank values keep their leading spaces.
                                    If content(i1, 1).TrimEnd = StringTable.GetString14() Then
                                        custprops(i1 - 1, 1) = UseStyle
                                    Else
                                        custprops(i1 - 1, 1) = content(i1, 1).TrimEnd
                                    End If
                                Next
                            Case StringTable.GetString232()
                                getSheetCustomProperty = True
                                content = readSheet(wSh, True)
                                ReDim sheetcustprops(content.GetUpperBound(0) - 1, 1)
                                For i1 As Integer = content.GetLowerBound(0) + 1 To content.GetUpperBound(0)
                                    sheetcustprops(i1 - 1, 0) = content(i1, 0).Trim
                                    If content(i1, 1).TrimEnd = StringTable.GetString14() Then
                                        sheetcustprops(i1 - 1, 1) = UseStyle
                                    Else
                                        sheetcustprops(i1 - 1, 1) = content(i1, 1).TrimEnd
                                    End If
                                Next
                            Case StringTable.GetString233()
                                content = readSheet(wSh, True)
                                ' The sheet list is stored with its header row, because
                                ' CheckSheetNames and CreateSheets find each column by that
                                ' header.
                                XlsContent = content
                                getXlsList = True
                            Case StringTable.GetString234()
                                content = readSheet(wSh, False)
                                ' The folder list skips one header row. Each path is resolved
                                ' against the workbook folder before it is stored.
                                ReDim custompropfolder(content.GetUpperBound(0) - 1)
                                For i1 As Integer = content.GetLowerBound(0) + 1 To content.GetUpperBound(0)
                                    cellPath = content(i1, 0)
                                    checkValidPath(cellPath, False)
                                    custompropfolder(i1 - 1) = cellPath
                                Next
                            Case StringTable.GetString235()
                                content = readSheet(wSh, False)
                                ' The callout table skips two header rows, so row i1 goes to index
                                ' i1 - 2. For example, 5 rows (upper bound 4) give
                                ' CalloutBlocks(2, 1), filled from rows 2 to 4.
                                ReDim CalloutBlocks(content.GetUpperBound(0) - 2, 1)
                                For i1 As Integer = content.GetLowerBound(0) + 2 To content.GetUpperBound(0)
                                    cellPath = content(i1, 0)
                                    checkValidPath(cellPath, False)
                                    CalloutBlocks(i1 - 2, 0) = cellPath
                                    CalloutBlocks(i1 - 2, 1) = content(i1, 1)
                                Next
                            Case StringTable.GetString236()
                                content = readSheet(wSh, False)
                                Me.ReadXrefTable(content)
                        End Select
                    Next
                    ' The first assignment replaces the ByRef errmsg, and the later ones append to
                    ' it. Each missing required worksheet adds its own text, trimmed after each
                    ' step.
                    If Not getSettingsSheet Then errmsg = StringTable.GetString257()
                    If Not getXlsList Then errmsg = errmsg & StringTable.GetString258()
                    errmsg = errmsg.Trim
                    If Not getCustomProperty Then errmsg = errmsg & StringTable.GetString259()
                    errmsg = errmsg.Trim
                    If Not getSheetCustomProperty Then errmsg = errmsg & StringTable.GetString260()
                    errmsg = errmsg.Trim
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    MessageBoxShow(StringTable.GetString261() & ex.Message)
                End Try
                xlsStream.Close()
            End Using
        End Sub

        ''' <summary>
        ''' Builds the xrefs list from the xref worksheet. Columns are located by lower-case header:
        ''' exact names for path, file, layer, X and Y, and a prefix for the tag and relative-path
        ''' columns. A header that is absent leaves its index at 0.
        ''' </summary>
        Private Sub ReadXrefTable(ByVal table As String(,))
            Dim colPath, colFile, colLayer, colX, colY, colTags, colRelative As Integer
            xrefs = New List(Of Xref)
            dwgXrefTags = New Dictionary(Of String, String)
            Dim defaultLayer As String = CStr(AcCoreApp.GetSystemVariable(StringTable.GetString262()))
            ' A current-layer value equal to GetString149 is replaced by GetString14, so rows
            ' without a layer leave the inserted reference on its default layer.
            If defaultLayer = StringTable.GetString149() Then
                defaultLayer = StringTable.GetString14()
            End If
            For colIndex As Integer = table.GetLowerBound(1) To table.GetUpperBound(1)
                Dim header As String = table(0, colIndex).ToLower
                Select Case header
                    Case StringTable.GetString263()
                        colPath = colIndex
                    Case StringTable.GetString264()
                        colFile = colIndex
                    Case StringTable.GetString265()
                        colLayer = colIndex
                    Case StringTable.GetString266()
                        colX = colIndex
                    Case StringTable.GetString267()
                        colY = colIndex
                    Case Else
                        If header.StartsWith(StringTable.GetString268()) Then
                            colTags = colIndex
                        ElseIf header.StartsWith(StringTable.GetString269()) Then
                            colRelative = colIndex
                        End If
                End Select
            Next
            ' Messages from this loop go through MessageBoxX between Lock and Release, separately
            ' from SSCreator's own queue.
            MessageBoxX.Lock(False)
            For row As Integer = 1 To table.GetUpperBound(0)
                Dim xr As New Xref
                Dim folder As String = table(row, colPath)
                Try
                    Me.checkValidPath(folder, False)
                    Dim xrefFileName As String = table(row, colFile)
                    ' The folder is resolved against the workbook folder before being combined
                    ' with the file name. A row whose file is missing is reported and not added.
                    xr.filepath = Path.Combine(folder, xrefFileName)
                    If xr.filepath <> StringTable.GetString14() Then
                        If Not File.Exists(xr.filepath) Then
                            MessageBoxX.Show(StringTable.GetString270() & xr.filepath, False, False, False)
                        Else
                            xr.layer = table(row, colLayer)
                            If xr.layer = StringTable.GetString14() Then
                                xr.layer = defaultLayer
                            End If
                            xr.x = Commons1.ValX(table(row, colX), False)
                            xr.y = Commons1.ValX(table(row, colY), False)
                            xr.grouptags = table(row, colTags)
                            Dim relative As String = table(row, colRelative)
                            If relative <> StringTable.GetString14() Then
                                ' relativepath is True when the cell, lower-cased, contains
                                ' GetString271. A cell equal to GetString14 leaves the default
                                ' False.
                                xr.relativepath = relative.ToLower.Contains(StringTable.GetString271())
                            End If
                            xrefs.Add(xr)
                        End If
                    End If
                Catch ex As System.Exception
                    ' row + 1 gives the row number as seen in the worksheet. For example, table
                    ' row 4 is worksheet row 5.
                    MessageBoxX.Show(StringTable.GetString272() & (row + 1).ToString & StringTable.GetString273() & ex.Message, False, False, False)
                End Try
            Next
            MessageBoxX.Release(Nothing)
            ' Only rows whose file existed and that raised no exception are counted.
            ed.WriteMessage(StringTable.GetString18() & xrefs.Count.ToString & StringTable.GetString274())
        End Sub

        ''' <summary>
        ''' Launch a subset creator from a previously decoded excel file reading
        ''' </summary>
        ''' <param name="totalnumberofitems">count of items to create</param>
        ''' <param name="sheetCounter">count of sheets created</param>
        ''' <param name="subsetdwg"></param>
        ''' <param name="checkedTemplates"></param>
        ''' <param name="Partner">user's purchased as partner.</param>
        ''' <param name="Noparta">user's purchased without partner.</param>
        ''' <remarks></remarks>
        Private Function CreateSheets(ByRef totalnumberofitems As Integer, ByRef sheetCounter As Integer, ByRef subsetdwg As IAcSmSubset, ByVal checkedTemplates As List(Of String), ByVal Partner As Boolean, ByVal Noparta As Boolean) As Boolean
            ' Handles one data row per pass. Each row either defines a subset and its default
            ' template, or adds one sheet together with its properties and xref tags. Returns
            ' False only when the user cancels at an overwrite question. Errors in a single row
            ' are reported, and the loop goes on.
            For rowIndex As Integer = Me.XlsContent.GetLowerBound(0) + 1 To Me.XlsContent.GetUpperBound(0) 'monitor line per line excel sheet content
                Dim propIndex As Integer = 0
                subsetName = StringTable.GetString14()
                Dim subsetPath As String = StringTable.GetString14()
                xrefTags = StringTable.GetString14()
                sheetNum = StringTable.GetString14()
                sheetTitle = StringTable.GetString14()
                sheetFileName = StringTable.GetString14()
                sheetDescription = StringTable.GetString14()
                SheetLayoutTmplLayout = StringTable.GetString14()
                SheetLayoutTmplDWT = StringTable.GetString14()
                sheetLayoutName = StringTable.GetString14()
                revisionNumber = StringTable.GetString14()
                revisionDate = StringTable.GetString14()
                issuePurpose = StringTable.GetString14()
                category = StringTable.GetString14()
                ' This makes room for one custom property per column. For example, 14 columns
                ' give slots 0 to 13, and each unrecognised header takes the next slot in column
                ' order.
                ReDim rowcustprops(XlsContent.GetUpperBound(1), 1)
                For colIndex As Integer = Me.XlsContent.GetLowerBound(1) To Me.XlsContent.GetUpperBound(1)
                    Dim colname As String = XlsContent(0, colIndex).Trim.ToUpper
                    Dim str As String = XlsContent(rowIndex, colIndex).Trim
                    Select Case colname
                        Case StringTable.GetString223()
                            sheetNum = str
                        Case StringTable.GetString224()
                            sheetTitle = str
                        ' This column is matched and ignored, so it is not turned into a custom
                        ' property by Case Else.
                        Case StringTable.GetString275()
                        Case StringTable.GetString225()
                            sheetFileName = str
                        Case StringTable.GetString276()
                            SheetLayoutTmplDWT = str
                        Case StringTable.GetString277()
                            SheetLayoutTmplLayout = str
                        Case StringTable.GetString278()
                            sheetLayoutName = str
                        Case StringTable.GetString279()
                            ' ValueOrDefault uses the untrimmed cell and substitutes UseStyle when
                            ' the trimmed text equals GetString14.
                            sheetDescription = ValueOrDefault(XlsContent(rowIndex, colIndex))
                        Case StringTable.GetString226()
                            subsetName = str
                        Case StringTable.GetString227()
                            subsetPath = str
                            If subsetPath <> StringTable.GetString14() Then
                                ' canBeUsingRoot makes checkValidPath create a missing folder
                                ' through MkDirFromBase. If the folder still does not exist, it is
                                ' reported and the subset gets no explicit path.
                                Me.checkValidPath(subsetPath, True)
                                If Not Directory.Exists(subsetPath) Then
                                    MessageBoxShow(StringTable.GetString284() & subsetPath)
                                    subsetPath = StringTable.GetString14()
                                End If
                            End If
                        Case StringTable.GetString280()
                            revisionNumber = ValueOrDefault(XlsContent(rowIndex, colIndex))
                        Case StringTable.GetString281()
                            revisionDate = ValueOrDefault(XlsContent(rowIndex, colIndex))
                        Case StringTable.GetString282()
                            issuePurpose = ValueOrDefault(XlsContent(rowIndex, colIndex))
                        Case StringTable.GetString283()
                            category = ValueOrDefault(XlsContent(rowIndex, colIndex))
                        Case Else
                            ' A header containing GetString285 supplies the row's xref tags. Any
                            ' other unrecognised header becomes a custom property in the next free
                            ' slot.
                            If colname.Contains(StringTable.GetString285()) Then
                                xrefTags = str
                            Else 'means we have custom properties
                                rowcustprops(propIndex, 0) = XlsContent(0, colIndex).Trim
                                rowcustprops(propIndex, 1) = ValueOrDefault(XlsContent(rowIndex, colIndex))
                                propIndex += 1
                            End If
                    End Select
                Next
                Dim subsetMessage As String = StringTable.GetString14()
                subsetdwg = Nothing
                'If we choose to create a new subset and there's no path for it take the root directory path
                If subsetName <> StringTable.GetString14() Then
                    ' Without a usable subset folder, and when sheets are not placed in subset
                    ' folders, the subset uses the sheet set's new-sheet location.
                    If subsetPath = StringTable.GetString14() OrElse Not Directory.Exists(subsetPath) Then
                        If Me.newSSFolder = False Then
                            subsetPath = sset.GetSheetSet.GetNewSheetLocation.GetFileName
                        End If
                    End If
                    subsetdwg = Me.sset.CreateSubSet(subsetName, subsetPath, subsetMessage)
                    If subsetMessage <> StringTable.GetString14() Then MessageBoxShow(subsetMessage)
                End If
                ' A file name left blank is derived from the number and title. For example, number
                ' A-101 and title Plan give A-101, then GetString125, then Plan. Without a number
                ' the title alone is used.
                If sheetFileName = StringTable.GetString14() Then
                    If sheetNum = StringTable.GetString14() Then
                        sheetFileName = sheetTitle
                    Else
                        sheetFileName = sheetNum & StringTable.GetString125() & sheetTitle
                    End If
                End If
                Try
                    ' A row with neither title nor file name only sets the default template of its
                    ' subset. It is not counted as an item, so it does not slow the progress bar.
                    If sheetTitle = StringTable.GetString14() And sheetFileName = StringTable.GetString14() Then
                        ' totalnumberofitems is passed ByRef from itemCount, so rows that are not
                        ' sheets stop inflating the progress denominator.
                        totalnumberofitems -= 1
                        If Not subsetdwg Is Nothing Then
                            Me.setDefaultTemplate(subsetdwg, SheetLayoutTmplDWT, SheetLayoutTmplLayout, checkedTemplates)
                        End If
                        Exit Try
                    ElseIf sheetTitle = StringTable.GetString14() Then
                        totalnumberofitems -= 1
                        Throw New Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.CreateInvalidName, StringTable.GetString286())
                    End If
                    Dim sheetFolder As String
                    Dim sheetPath As String
                    Dim sheetComponent As IAcSmComponent
                    ' The GetString117 extension is appended when the name does not already end
                    ' with GetString287 (compared in upper case).
                    If Not sheetFileName.ToUpper.EndsWith(StringTable.GetString287()) Then
                        sheetFileName = sheetFileName & StringTable.GetString117()
                    End If
                    ' The counter rises for every row that reaches this point, including rows
                    ' skipped further on. It drives both the progress value and the sheet counter
                    ' used by the thirteen-row stop.
                    sheetCounter += 1
                    ' The subset's new-sheet folder is used only when it exists. Otherwise the
                    ' sheet set's new-sheet location is used.
                    If subsetdwg IsNot Nothing AndAlso subsetdwg.GetNewSheetLocation IsNot Nothing Then
                        sheetFolder = subsetdwg.GetNewSheetLocation.GetFileName
                        If Not Directory.Exists(sheetFolder) Then
                            sheetFolder = sset.GetSheetSet.GetNewSheetLocation.GetFileName
                        End If
                    Else
                        sheetFolder = sset.GetSheetSet.GetNewSheetLocation.GetFileName
                    End If
                    sheetPath = sheetFolder & StringTable.GetString77() & sheetFileName
                    ' For an existing drawing, a path already marked as kept skips the row, and a
                    ' path created earlier in this run goes straight on so that another layout is
                    ' added to it. Otherwise the stored or chosen answer decides whether the file
                    ' is kept and referenced or deleted and recreated.
                    If File.Exists(sheetPath) Then
                        If createdSheets.Contains(StringTable.GetString288() & sheetPath) Then Exit Try
                        If Not createdSheets.Contains(sheetPath) Then
                            Dim answer As frmMessages.YesNoToAll
                            ' The dialog appears only when dialogs are allowed and no ToAll answer
                            ' is stored. A plain Yes or No applies to the current file only, so
                            ' the next existing file asks again.
                            If Not SSCreator.prevDialogSuppressedInCode AndAlso Not (_yesNoToAllChoice = frmMessages.YesNoToAll.YesToAll Or _yesNoToAllChoice = frmMessages.YesNoToAll.NoToAll) Then
                                Dim frm As New frmMessages
                                frm.YesNoToAllMode(StringTable.GetString289() & sheetFolder & StringTable.GetString77() & sheetFileName & StringTable.GetString290())
                                AcApp.ShowModalDialog(frm)
                                _yesNoToAllChoice = frm.res
                            End If
                            answer = _yesNoToAllChoice
                            If answer = frmMessages.YesNoToAll.Cancel Then
                                Me.updateProgress(100, StringTable.GetString291(), True)
                                Return False
                            End If
                            If answer = frmMessages.YesNoToAll.NoToAll Or answer = frmMessages.YesNoToAll.No Then
                                MessageBoxShow(StringTable.GetString292() & sheetFileName)
                                createdSheets.Add(StringTable.GetString288() & sheetPath)
                            Else
                                ' The drawing is closed without saving before deletion. If the
                                ' deletion fails, the file is treated as if the answer were No and
                                ' is kept.
                                Try
                                    Me.CloseDrawingIfOpen(sheetPath)
                                    File.Delete(sheetPath)
                                    MessageBoxShow(StringTable.GetString293() & sheetFileName)
                                Catch ex As System.Exception
                                    MessageBoxShow(StringTable.GetString294() & sheetFileName & StringTable.GetString295() & sheetTitle)
                                    MessageBoxShow(StringTable.GetString292() & sheetFileName)
                                    createdSheets.Add(StringTable.GetString288() & sheetPath)
                                End Try
                            End If
                        End If
                    End If

                    ' Progress runs from 15 to 90 across the rows. For example, 3 of 12 items
                    ' gives 15 + CInt(18.75) = 34.
                    Me.updateProgress(15 + CInt(75 * sheetCounter / totalnumberofitems), StringTable.GetString296() & sheetNum & StringTable.GetString133() & sheetTitle, False)

                    ' The row's template is set as the default of the subset, or of the sheet set
                    ' when there is no subset, before the sheet is created from it.
                    Me.setDefaultTemplate(subsetdwg, SheetLayoutTmplDWT, SheetLayoutTmplLayout, checkedTemplates)
                    sheetComponent = Me.AddSheetToSet(subsetdwg, sheetFolder)

                    ' After a sheet without a subset used a row-specific template, the sheet set
                    ' default is reset to the workbook's template and layout. Passing Nothing
                    ' skips the template checks.
                    If subsetdwg Is Nothing AndAlso SheetLayoutTmplDWT <> StringTable.GetString14() Then
                        Me.setDefaultTemplate(Nothing, filename, defaultLayoutName, Nothing)
                    End If
                    If sheetComponent Is Nothing Then Exit Try

                    ' Values are written for this sheet only. Slots whose name equals GetString14
                    ' are skipped, and each failure is reported without stopping the remaining
                    ' properties.
                    For i As Integer = 0 To rowcustprops.GetUpperBound(0)
                        Try
                            If rowcustprops(i, 0) <> StringTable.GetString14() Then
                                Me.sset.AddCustomProperty(rowcustprops(i, 0), rowcustprops(i, 1), sheetComponent, PropertyFlags.CUSTOM_SHEET_PROP)
                            End If
                        Catch ae As Autodesk.AutoCAD.Runtime.Exception
                            If SSCreator.prevDialogSuppressedInCode Then
                                ed.WriteMessage(StringTable.GetString297() & rowcustprops(i, 0) & StringTable.GetString298() & rowcustprops(i, 1) & StringTable.GetString211() & ae.Message & StringTable.GetString18())
                            Else
                                MsgBox(StringTable.GetString297() & rowcustprops(i, 0) & StringTable.GetString298() & rowcustprops(i, 1) & StringTable.GetString211() & ae.Message, MsgBoxStyle.Critical)
                            End If
                        End Try
                    Next
                    sheetComponent = Nothing
                Catch ae As Autodesk.AutoCAD.Runtime.Exception
                    MessageBoxShow(StringTable.GetString299() & sheetTitle & StringTable.GetString300() & ae.Message)
                End Try

                ' When Partner is False and Noparta is True, the loop ends after the row that
                ' brings the counter to 13, with a message.
                If Not Partner AndAlso (Noparta And sheetCounter = 13) Then
                    MsgBox(StringTable.GetString301(), MsgBoxStyle.OkOnly, StringTable.GetString10())
                    Exit For
                End If
            Next rowIndex

            Return True
        End Function

        ''' <summary>
        ''' Adds the current row's sheet to the subset, or to the sheet set when subset is Nothing,
        ''' and returns the new component or Nothing. A path not yet seen in this run goes straight
        ''' to sset.AddSheet. A path already created or kept first gets the template layout copied
        ''' into the drawing when it lacks it, then is added by its full path.
        ''' </summary>
        Private Function AddSheetToSet(ByVal subset As IAcSmSubset, ByVal sheetFolder As String) As IAcSmComponent
            Dim newSheet As IAcSmComponent = Nothing
            ' The layout is named after the sheet title unless the row gives its own layout name.
            Dim layoutName As String = sheetTitle
            If sheetLayoutName <> StringTable.GetString14() Then
                layoutName = sheetLayoutName
            End If
            Dim templateRef As AcSmAcDbLayoutReference
            If subset Is Nothing Then
                templateRef = sset.GetSheetSet.GetDefDwtLayout
            Else
                templateRef = subset.GetDefDwtLayout
                ' A subset without a default template, or with an empty template file name, falls
                ' back to the sheet set's default template.
                If templateRef Is Nothing OrElse templateRef.GetFileName = StringTable.GetString14() Then
                    templateRef = sset.GetSheetSet.GetDefDwtLayout
                End If
            End If
            Dim templateDb As Database = Nothing
            If templateRef Is Nothing Then
                MessageBoxShow(StringTable.GetString302() & sheetTitle)
            Else
                Dim templateFile As String = templateRef.GetFileName
                Dim templateLayout As String = templateRef.GetName
                Dim sheetPath As String = sheetFolder & StringTable.GetString77() & sheetFileName
                If Not createdSheets.Contains(sheetPath) AndAlso Not createdSheets.Contains(StringTable.GetString288() & sheetPath) Then
                    ' The file name is passed without its last four characters, the extension
                    ' appended or checked in CreateSheets. The path is recorded so that later rows
                    ' using the same drawing take the other branch.
                    newSheet = sset.AddSheet(subset, sheetFileName.Remove(sheetFileName.Length - 4, 4), sheetTitle, sheetNum, sheetDescription, revisionNumber, revisionDate, issuePurpose, category, layoutName, StringTable.GetString14())
                    createdSheets.Add(sheetPath)
                ElseIf templateRef Is Nothing Then
                    MessageBoxShow(StringTable.GetString303() & sheetTitle)
                Else
                    ' The drawing is closed in the editor first, because it is then read with
                    ' OpenForReadAndWriteNoShare.
                    Me.CloseDrawingIfOpen(sheetPath)
                    Dim sheetDb As New Database(False, True)
                    Using sheetDb
                        sheetDb.ReadDwgFile(sheetPath, FileOpenMode.OpenForReadAndWriteNoShare, True, StringTable.GetString14())
                        Dim hasLayout As Boolean = False
                        Using trans As Transaction = sheetDb.TransactionManager.StartTransaction()
                            ' This transaction only reads the layout dictionary, so it is disposed
                            ' without committing.
                            If DirectCast(trans.GetObject(sheetDb.LayoutDictionaryId, OpenMode.ForRead), DBDictionary).Contains(layoutName) Then
                                hasLayout = True
                            End If
                        End Using
                        If Not hasLayout Then
                            Try
                                templateDb = New Database(False, True)
                                templateDb.ReadDwgFile(templateFile, FileOpenMode.OpenForReadAndAllShare, True, StringTable.GetString14())
                                templateDb.CloseInput(True)
                                SSCreator.CopyLayout(templateDb, sheetDb, templateLayout, layoutName)
                                ' CloseInput loads the whole drawing and releases the file before
                                ' SaveAs writes back to the same path.
                                sheetDb.CloseInput(True)
                                ' The drawing is saved in the higher of its original DwgVersion
                                ' and the last entry of GetSupportedSaveVersions.
                                sheetDb.SaveAs(sheetDb.Filename, Math.Max(sheetDb.OriginalFileVersion, sheetDb.GetSupportedSaveVersions.Last))
                            Catch ex As System.Exception
                                WinForms.MessageBox.Show(StringTable.GetString304() & ex.Message)
                            Finally
                                Try
                                    If templateDb IsNot Nothing Then templateDb.Dispose()
                                Catch
                                End Try
                            End Try
                        End If
                    End Using
                    Try
                        newSheet = sset.AddSheet(subset, sheetFileName.Remove(sheetFileName.Length - 4, 4), sheetTitle, sheetNum, sheetDescription, revisionNumber, revisionDate, issuePurpose, category, layoutName, sheetFolder & StringTable.GetString77() & sheetFileName)
                    Catch ex As System.Exception
                        ed.WriteMessage(StringTable.GetString305() & ex.Message)
                    End Try
                End If
                ' Tags are stored under the lower-cased path and accumulate across rows that use
                ' the same drawing. For example, tags A and then B give A, then GetString2, then
                ' B.
                If newSheet IsNot Nothing AndAlso xrefTags <> StringTable.GetString14() Then
                    sheetPath = sheetPath.ToLower
                    If dwgXrefTags.ContainsKey(sheetPath) Then
                        Dim existingTags As String = dwgXrefTags(sheetPath)
                        xrefTags = existingTags & StringTable.GetString2() & xrefTags
                    End If
                    dwgXrefTags(sheetPath) = xrefTags
                End If
            End If
            Return newSheet
        End Function

        ''' <summary>
        ''' Attaches the tagged xrefs to each drawing in dwgXrefTags, moving the progress bar from
        ''' 80 to 90. A failure on one drawing is reported, and the next drawing is still processed.
        ''' </summary>
        Private Sub ApplyXrefs()
            Dim done As Integer = 0
            If dwgXrefTags IsNot Nothing AndAlso dwgXrefTags.Count <> 0 Then
                Me.updateProgress(80, StringTable.GetString306(), False)
                For Each dwgPath As String In dwgXrefTags.Keys
                    Dim tags As String = dwgXrefTags(dwgPath)
                    Try
                        Me.AttachTaggedXrefs(dwgPath, tags)
                    Catch ex As System.Exception
                        MessageBoxShow(StringTable.GetString307() & dwgPath & StringTable.GetString114() & ex.Message)
                    End Try
                    done += 1
                    ' For example, with 4 drawings, finishing the second gives CInt(80 + 2 * 10 /
                    ' 4) = 85.
                    Me.updateProgress(CInt(80 + done * 10 / dwgXrefTags.Count), StringTable.GetString308(), False)
                Next
                Me.updateProgress(90, StringTable.GetString308(), False)
            End If
        End Sub

        ''' <summary>
        ''' Selects every xref with at least one group tag equal to one of the sheet's tags, after
        ''' Trim and in upper case. It then opens the drawing exclusively, inserts all matches in
        ''' one transaction and saves the drawing. With no match the drawing is left untouched.
        ''' </summary>
        Private Sub AttachTaggedXrefs(ByVal dwgPath As String, ByVal tags As String)
            If tags <> StringTable.GetString14() Then
                Dim matching As New List(Of Xref)
                ' Both tag lists are split on GetString2 with RemoveEmptyEntries, so separators
                ' next to each other produce no empty tag.
                Dim wanted As String() = tags.Split(New String() {StringTable.GetString2()}, StringSplitOptions.RemoveEmptyEntries)
                For Each xr As Xref In xrefs
                    Dim xrTags As String() = xr.grouptags.Split(New String() {StringTable.GetString2()}, StringSplitOptions.RemoveEmptyEntries)
                    Dim found As Boolean = False
                    For Each tag As String In wanted
                        For Each xrTag As String In xrTags
                            If tag.Trim.ToUpper = xrTag.Trim.ToUpper Then
                                found = True
                                Exit For
                            End If
                        Next
                        If found Then Exit For
                    Next
                    If found Then matching.Add(xr)
                Next
                If matching.Count = 0 Then
                    MessageBoxShow(StringTable.GetString309() & tags & StringTable.GetString310())
                    Return
                End If
                ' Any open copy in the editor is closed without saving before the file is read for
                ' writing.
                Me.CloseDrawingIfOpen(dwgPath)
                Dim db As New Database(False, True)
                Using db
                    db.ReadDwgFile(dwgPath, FileOpenMode.OpenForReadAndWriteNoShare, True, StringTable.GetString14())
                    Using trans As Transaction = db.TransactionManager.StartTransaction()
                        For Each xr As Xref In matching
                            Me.InsertXref(db, trans, xr)
                        Next
                        trans.Commit()
                    End Using
                    db.CloseInput(True)
                    db.SaveAs(db.Filename, Math.Max(db.OriginalFileVersion, db.GetSupportedSaveVersions.Last))
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Closes without saving the first open named drawing whose name matches dwgPath, ignoring
        ''' case. If that leaves no document, a new one is added so that MdiActiveDocument and the
        ''' editor stay available. The ed field is refreshed because the active document may have
        ''' changed.
        ''' </summary>
        Public Sub CloseDrawingIfOpen(ByVal dwgPath As String)
            dwgPath = dwgPath.ToLower
            For Each doc As Document In AcCoreApp.DocumentManager
                If doc.IsNamedDrawing AndAlso doc.Name.ToLower = dwgPath Then
                    doc.CloseAndDiscard()
                    If AcCoreApp.DocumentManager.Count = 0 Then AcCoreApp.DocumentManager.Add(StringTable.GetString14())
                    ed = AcCoreApp.DocumentManager.MdiActiveDocument.Editor
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Attaches xrefItem's file to hostDb, with a block name taken from the file name without
        ''' extension. It then inserts one reference at (x, y, 0) in model space. The caller's
        ''' transaction must be committed for the result to be kept.
        ''' </summary>
        Public Sub InsertXref(ByVal hostDb As Database, ByVal trans As Transaction, ByVal xrefItem As Xref)
            Dim lt As BlockTable = trans.GetObject(hostDb.BlockTableId, OpenMode.ForRead)
            'Create a new external reference
            Dim newXref As ObjectId = hostDb.AttachXref(xrefItem.filepath, Path.GetFileNameWithoutExtension(xrefItem.filepath))
            ' An invalid id means the attach failed. This is reported, and no reference is
            ' inserted for this item.
            If Not newXref.IsValid Then
                MessageBoxShow(StringTable.GetString311() & xrefItem.filepath)
                Exit Sub
            End If
            Dim XRefblockRec As BlockTableRecord = trans.GetObject(newXref, OpenMode.ForRead)
            ' The stored path is made relative to the host drawing's own file name.
            If xrefItem.relativepath Then ConvertPathToRelative(XRefblockRec, hostDb)
            Dim br As New BlockReference(New Point3d(xrefItem.x, xrefItem.y, 0), XRefblockRec.Id)
            If xrefItem.layer <> StringTable.GetString14() Then
                Dim lTable As LayerTable = trans.GetObject(hostDb.LayerTableId, OpenMode.ForRead)
                Dim ltr As LayerTableRecord
                Dim lid As ObjectId
                ' An existing layer is reused. Otherwise a new layer is created. If creation
                ' fails, lid stays invalid and the reference keeps its default layer.
                If lTable.Has(xrefItem.layer) Then
                    lid = lTable.Item(xrefItem.layer)
                Else
                    Try
                        ltr = New LayerTableRecord
                        ltr.Name = xrefItem.layer
                        lTable.UpgradeOpen()
                        lid = lTable.Add(ltr)
                        trans.AddNewlyCreatedDBObject(ltr, True)
                    Catch ex As System.Exception
                        MessageBoxShow("The layer " & xrefItem.layer & " could not be created: " & ex.Message)
                    End Try
                End If
                If lid.IsValid Then br.LayerId = lid
            End If
            DirectCast(trans.GetObject(lt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord).AppendEntity(br)
            trans.AddNewlyCreatedDBObject(br, True)
        End Sub

        ''' <summary>
        ''' Replaces the xref block's path with a relative form, computed by FilePathTool against
        ''' the host drawing's file name using the Dot format. The block is upgraded to write first
        ''' when needed.
        ''' </summary>
        Private Sub ConvertPathToRelative(ByVal xrefblock As BlockTableRecord, ByVal hostDb As Database)
            If Not xrefblock.IsWriteEnabled Then
                xrefblock.UpgradeOpen()
            End If
            Dim originalPath As String = xrefblock.PathName
            Dim hostPath As String = hostDb.Filename
            Dim fixedPath As String = FilePathTool.FixPath2Relative(originalPath, hostPath, FilePathTool.RelativePathFormat.Dot)
            xrefblock.PathName = fixedPath
        End Sub

        ''' <summary>
        ''' Sets templatePath and templateLayout as the default template of subsetdwg, or of the
        ''' sheet set when subsetdwg is Nothing. checkedTemplates caches one verdict per pair, keyed
        ''' as upper-case path, GetString158, upper-case layout. A GetString288 prefix marks a bad
        ''' pair. A Nothing list skips all checks.
        ''' </summary>
        Private Sub setDefaultTemplate(ByVal subsetdwg As IAcSmSubset, ByVal templatePath As String, ByVal templateLayout As String, ByRef checkedTemplates As List(Of String))
            If templatePath <> StringTable.GetString14() Then
                ' templatePath is passed ByVal, so it is resolved only locally. The resolved path
                ' is the one checked and stored.
                Me.checkValidPath(templatePath, False)
                If subsetdwg Is Nothing Then subsetdwg = sset.GetSheetSet
                Dim setTemplate As Boolean = False
                If checkedTemplates Is Nothing Then
                    setTemplate = True
                ElseIf Not checkedTemplates Is Nothing AndAlso checkedTemplates.Contains(StringTable.GetString288() & templatePath.ToUpper & StringTable.GetString158() & templateLayout.ToUpper) Then
                    setTemplate = False
                ElseIf Not checkedTemplates Is Nothing AndAlso checkedTemplates.Contains(templatePath.ToUpper & StringTable.GetString158() & templateLayout.ToUpper) Then
                    setTemplate = True
                Else
                    ' Each new pair is checked on disk once: the file must exist and contain the
                    ' layout. A failure is recorded and reported once, so later rows with the same
                    ' pair stay silent.
                    If File.Exists(templatePath) Then
                        If ListLayoutsInDWG(templatePath).Contains(templateLayout.ToUpper) Then
                            setTemplate = True
                            checkedTemplates.Add(templatePath.ToUpper & StringTable.GetString158() & templateLayout.ToUpper)
                        Else ' exists but the layoutname is not in the dwg
                            checkedTemplates.Add(StringTable.GetString288() & templatePath.ToUpper & StringTable.GetString158() & templateLayout.ToUpper)
                            MessageBoxShow(StringTable.GetString312() & templateLayout & StringTable.GetString313() & templatePath & StringTable.GetString152())
                        End If
                    Else ' the dwg does not exist
                        checkedTemplates.Add(StringTable.GetString288() & templatePath.ToUpper & StringTable.GetString158() & templateLayout.ToUpper)
                        MessageBoxShow(StringTable.GetString314() & templatePath)
                    End If
                End If
                If setTemplate Then
                    ' The layout reference is created through COM from the CLSID text in
                    ' GetString108 and attached while the sheet set database is locked. It is
                    ' unlocked again afterwards.
                    sset.LockDatabase()
                    Dim lr As AcSmAcDbLayoutReference = Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid(StringTable.GetString108())))
                    lr.InitNew(subsetdwg)
                    lr.SetName(templateLayout)
                    lr.SetFileName(templatePath)
                    subsetdwg.SetDefDwtLayout(lr)
                    sset.UnlockDatabase()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the default property value when the cell is empty
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ValueOrDefault(ByVal cell As String) As String
            ' A cell with text is returned untrimmed, so a leading space in a revision or category
            ' value is kept.
            If cell.Trim = StringTable.GetString14() Then
                Return UseStyle
            Else
                Return cell
            End If
        End Function

        ''' <summary>
        ''' Updates the progress form and echoes the value and message to the command line, using
        ''' the active document's editor fetched on each call. With CloseForm it also writes the
        ''' message alone and closes the form. currentConsoleProgress must already exist.
        ''' </summary>
        Private Sub updateProgress(ByVal value As Integer, ByVal msg As String, Optional ByVal CloseForm As Boolean = False)
            Dim ed As Editor
            ' The two controls named by GetString315 and GetString316 are hidden again on every
            ' call.
            For Each ctrl As WinForms.Control In currentConsoleProgress.DisplayForm.Controls
                If ctrl.Name = StringTable.GetString315() Then
                    ctrl.Visible = False
                ElseIf ctrl.Name = StringTable.GetString316() Then
                    ctrl.Visible = False
                End If
            Next
            Me.currentConsoleProgress.Running(msg, value)
            ed = AcCoreApp.DocumentManager.MdiActiveDocument.Editor
            ed.WriteMessage(StringTable.GetString317() & value.ToString & StringTable.GetString318() & msg & StringTable.GetString18())
            If CloseForm Then
                ed.WriteMessage(msg & StringTable.GetString18())
                Me.currentConsoleProgress.Close()
            End If
        End Sub

        ''' <summary>
        ''' Resolves txt against DWGDirectory unless it matches the GetString319 or GetString145
        ''' patterns. GetString149 becomes the folder itself, and the GetString112 pattern drops its
        ''' first character before joining. The GetString320 pattern is appended directly, and any
        ''' other value is joined with GetString77. A value equal to GetString14 is unchanged.
        ''' </summary>
        Private Sub checkValidPath(ByRef txt As String, Optional ByVal canBeUsingRoot As Boolean = False)
            If Not txt Like StringTable.GetString319() AndAlso Not txt Like StringTable.GetString145() Then
                If txt = StringTable.GetString149() Then
                    txt = Me.DWGDirectory
                ElseIf txt Like StringTable.GetString112() Then
                    txt = Me.DWGDirectory & txt.Substring(1)
                ElseIf txt Like StringTable.GetString320() Then
                    txt = Me.DWGDirectory & txt
                ElseIf txt <> StringTable.GetString14() Then
                    txt = Me.DWGDirectory & StringTable.GetString77() & txt
                End If
            End If
            ' With canBeUsingRoot, a resolved folder that is missing is created along with any
            ' missing parents.
            If canBeUsingRoot AndAlso txt <> StringTable.GetString14() AndAlso Not Directory.Exists(txt) Then
                MkDirFromBase(txt)
            End If
        End Sub

        ''' <summary>
        ''' Walks up from fullname to the nearest existing folder, then creates the missing levels
        ''' from the top down. For example, with C:\a existing, C:\a\b\c creates C:\a\b and then
        ''' C:\a\b\c. The first creation failure stops the rest, and reaching GetString14 creates
        ''' nothing.
        ''' </summary>
        Private Sub MkDirFromBase(ByVal fullname As String)
            Dim folder As String = fullname
            Dim missingNames As New List(Of String)
            Do 'go till exit
                If folder = StringTable.GetString14() Then Exit Sub
                If Directory.Exists(folder) Then Exit Do
                missingNames.Add(Path.GetFileName(folder))
                folder = Path.GetDirectoryName(folder)
            Loop
            missingNames.Reverse()
            For Each name As String In missingNames
                folder = Path.Combine(folder, name)
                Try
                    Directory.CreateDirectory(folder)
                Catch ae As System.Exception
                    Exit Sub
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Shows the layouts numbered from 1 in an InputBox that starts with GetString322, and
        ''' returns the typed number minus one. Val reads the leading digits, so "2x" selects index
        ''' 1. BuildSheetSet decides what to do with a negative or out-of-range index.
        ''' </summary>
        Public Function PromptSelectLayout(ByVal layoutNames As List(Of String), ByVal message As String) As Integer
            message = message & StringTable.GetString18()
            Dim number As Integer = 0
            For Each layoutName As String In layoutNames
                number = number + 1
                message = message & StringTable.GetString18() & number.ToString & StringTable.GetString321() & layoutName & StringTable.GetString18()
            Next
            Return CInt(Val(InputBox(message, StringTable.GetString10(), StringTable.GetString322()))) - 1
        End Function
    End Class

    ''' <summary>
    ''' One usable row of the xref worksheet: the resolved file path, the target layer, the
    ''' insertion X and Y, the group tags matched by AttachTaggedXrefs, and whether the path should
    ''' be made relative.
    ''' </summary>
    Public Class Xref
        Public filepath As String
        Public layer As String
        Public x As Double
        Public y As Double
        Public grouptags As String
        Public relativepath As Boolean
    End Class
End Class
End Namespace
