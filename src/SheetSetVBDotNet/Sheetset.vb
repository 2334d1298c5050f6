Imports Autodesk.AutoCAD.DatabaseServices
Imports ACSMCOMPONENTS24Lib
Imports Strings
Imports AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace SheetSetVBDotNet
''' <summary>
''' The sheet set being built, through the Sheet Set Manager. Each change is made between
''' LockDatabase and UnlockDatabase, which saves the .dst, so the file on disk is always current.
''' </summary>
Public Class Sheetset
    Private ReadOnly mgr As New AcSmSheetSetMgr
    Private db As AcSmDatabase
    Private ss As AcSmSheetSet

    ''' <summary>
    ''' When True, a subset created without a folder gets one named after it, under its parent's.
    ''' </summary>
    Public Property NewSheetLocatesInSubSetFolder As Boolean

    ''' <summary>
    ''' Nothing until CreateSheetSet has succeeded.
    ''' </summary>
    Public Function GetSheetSet() As AcSmSheetSet
        Return ss
    End Function

    Public Sub LockDatabase()
        db.LockDb(db)
    End Sub

    Public Sub UnlockDatabase()
        db.UnlockDb(db, True)
    End Sub

    ''' <summary>
    ''' Creates folder\name.dst, or the file folder names when it is a .dst path, from the sheet
    ''' set template when one is given. When the file can't be created, GetSheetSet stays Nothing.
    ''' </summary>
    Public Sub CreateSheetSet(ByVal name As String, ByVal folder As String, ByVal sheetSetName As String, ByVal description As String, ByVal projectName As String, ByVal phase As String, ByVal projectNumber As String, ByVal sheetSetTemplate As String, ByVal templateFile As String, ByVal templateFolder As String, ByVal templateLayout As String, ByVal newSheetLocation As String, ByVal pageSetupOverrides As String)
        Dim dstPath As String = folder
        If Not folder.ToUpper.EndsWith(StringTable.GetString189()) Then dstPath = folder & StringTable.GetString77() & name & StringTable.GetString105()
        ss = Nothing
        Try
            db = mgr.CreateDatabase(dstPath, sheetSetTemplate, False)
        Catch ex As System.Exception
            db = Nothing
            Return
        End Try
        ss = db.GetSheetSet
        LockDatabase()
        ss.SetName(sheetSetName)
        ss.SetDesc(description)
        ss.SetProjectName(projectName)
        ss.SetProjectPhase(phase)
        ss.SetProjectNumber(projectNumber)
        ss.SetNewSheetLocation(NewFileReference(newSheetLocation))
        ss.SetDefDwtLayout(NewLayoutReference(ss, templateFolder & StringTable.GetString77() & templateFile, templateLayout))
        If pageSetupOverrides <> StringTable.GetString14() Then ss.SetAltPageSetups(NewLayoutReference(ss, pageSetupOverrides, StringTable.GetString14()))
        UnlockDatabase()
    End Sub

    ''' <summary>
    ''' A "\" in the name nests subsets; a subset of that name under the same parent is reused. A
    ''' path becomes the new sheet location of the last one. A folder that can't be created is
    ''' reported in message.
    ''' </summary>
    Public Function CreateSubSet(ByVal name As String, ByVal path As String, ByRef message As String) As IAcSmSubset
        Dim names As String() = name.Split(New String() {StringTable.GetString77()}, StringSplitOptions.RemoveEmptyEntries)
        Dim parent As IAcSmSubset = ss
        Dim subset As IAcSmSubset = Nothing
        LockDatabase()
        Try
            For i As Integer = 0 To names.Length - 1
                subset = FindSubset(parent, names(i).Trim)
                If subset Is Nothing Then
                    subset = parent.CreateSubset(names(i).Trim, StringTable.GetString14())
                    Dim folder As String = StringTable.GetString14()
                    If i = names.Length - 1 AndAlso path <> StringTable.GetString14() Then
                        folder = path
                    ElseIf NewSheetLocatesInSubSetFolder Then
                        folder = Location(parent) & StringTable.GetString77() & names(i).Trim
                        Try
                            Directory.CreateDirectory(folder)
                        Catch ex As System.Exception
                            message = StringTable.GetString284() & folder
                            folder = StringTable.GetString14()
                        End Try
                    End If
                    If folder <> StringTable.GetString14() Then subset.SetNewSheetLocation(NewFileReference(folder))
                End If
                parent = subset
            Next
        Finally
            UnlockDatabase()
        End Try
        Return subset
    End Function

    Private Shared Function FindSubset(ByVal parent As IAcSmSubset, ByVal name As String) As IAcSmSubset
        Dim components As IAcSmEnumComponent = parent.GetSheetEnumerator
        Dim component As IAcSmComponent = components.Next
        While component IsNot Nothing
            If TypeOf component Is IAcSmSubset AndAlso component.GetName.ToLower = name.ToLower Then Return component
            component = components.Next
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' The subset's new sheet location when it has one that exists, else the sheet set's.
    ''' </summary>
    Private Function Location(ByVal subset As IAcSmSubset) As String
        If subset IsNot Nothing AndAlso subset.GetNewSheetLocation IsNot Nothing AndAlso Directory.Exists(subset.GetNewSheetLocation.GetFileName) Then
            Return subset.GetNewSheetLocation.GetFileName
        End If
        Return ss.GetNewSheetLocation.GetFileName
    End Function

    ''' <summary>
    ''' Without an existing drawing, makes fileName.dwg in the subset's sheet folder from the
    ''' default template layout (the subset's, else the sheet set's), its layout named layoutName.
    ''' The drawing's layout is then imported as a sheet of the subset, or of the sheet set.
    ''' </summary>
    Public Function AddSheet(ByVal subset As IAcSmSubset, ByVal fileName As String, ByVal title As String, ByVal number As String, ByVal description As String, ByVal revisionNumber As String, ByVal revisionDate As String, ByVal issuePurpose As String, ByVal category As String, ByVal layoutName As String, ByVal existingDrawing As String) As IAcSmComponent
        Dim owner As IAcSmSubset = If(subset, ss)
        Dim dwgPath As String = existingDrawing
        If dwgPath = StringTable.GetString14() Then
            dwgPath = Location(subset) & StringTable.GetString77() & fileName & StringTable.GetString117()
            Dim templateRef As AcSmAcDbLayoutReference = Nothing
            If subset IsNot Nothing Then templateRef = subset.GetDefDwtLayout
            If templateRef Is Nothing OrElse templateRef.GetFileName = StringTable.GetString14() Then templateRef = ss.GetDefDwtLayout
            MakeDrawing(templateRef.GetFileName, templateRef.GetName, dwgPath, layoutName)
        End If
        Dim layoutRef As AcSmAcDbLayoutReference = NewLayoutReference(owner, dwgPath, layoutName)
        LockDatabase()
        Try
            Dim sheet As AcSmSheet = owner.ImportSheet(layoutRef)
            owner.InsertComponent(sheet, Nothing)
            sheet.SetNumber(number)
            sheet.SetTitle(title)
            sheet.SetDesc(description)
            sheet.SetRevisionNumber(revisionNumber)
            sheet.SetRevisionDate(revisionDate)
            sheet.SetIssuePurpose(issuePurpose)
            sheet.SetCategory(category)
            Return sheet
        Finally
            UnlockDatabase()
        End Try
    End Function

    Private Shared Sub MakeDrawing(ByVal templateFile As String, ByVal templateLayout As String, ByVal dwgPath As String, ByVal layoutName As String)
        Using templateDb As New Database(False, True)
            templateDb.ReadDwgFile(templateFile, FileOpenMode.OpenForReadAndAllShare, True, StringTable.GetString14())
            templateDb.CloseInput(True)
            Using sheetDb As New Database(True, True)
                If Not SSCreator.CopyLayout(templateDb, sheetDb, templateLayout, layoutName) Then
                    Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.FileAccessErr, StringTable.GetString312() & templateLayout & StringTable.GetString313() & templateFile & StringTable.GetString152())
                End If
                sheetDb.SaveAs(dwgPath, DwgVersion.Current)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Into owner's property bag, or the sheet set's when owner is Nothing. A property that can't
    ''' be added raises Autodesk.AutoCAD.Runtime.Exception.
    ''' </summary>
    Public Sub AddCustomProperty(ByVal name As String, ByVal value As String, ByVal owner As IAcSmComponent, ByVal flags As PropertyFlags)
        If owner Is Nothing Then owner = ss
        LockDatabase()
        Try
            Dim prop As New AcSmCustomPropertyValue
            prop.InitNew(owner)
            prop.SetFlags(flags)
            prop.SetValue(value)
            owner.GetCustomPropertyBag.SetProperty(name, prop)
        Catch ex As System.Exception
            Throw New Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.FileAccessErr, ex.Message)
        Finally
            UnlockDatabase()
        End Try
    End Sub

    Public Sub AddLabelBlock(ByVal name As String, ByVal file As String)
        LockDatabase()
        ss.SetDefLabelBlk(NewBlockReference(name, file))
        UnlockDatabase()
    End Sub

    Public Sub AddResourceFileLocation(ByVal folder As String)
        LockDatabase()
        ss.GetResources.Add(NewFileReference(folder))
        UnlockDatabase()
    End Sub

    Public Sub AddCalloutBlock(ByVal name As String, ByVal file As String)
        LockDatabase()
        ss.GetCalloutBlocks.Add(NewBlockReference(name, file))
        UnlockDatabase()
    End Sub

    ''' <summary>
    ''' Writes the message and closes the sheet set without saving it: its file has just been
    ''' rewritten by the merge.
    ''' </summary>
    Public Sub CleanUp(ByVal message As String)
        AcCoreApp.DocumentManager.MdiActiveDocument.Editor.WriteMessage(StringTable.GetString18() & message & StringTable.GetString18())
        mgr.Close(db)
        db = Nothing
        ss = Nothing
    End Sub

    Private Function NewFileReference(ByVal fileName As String) As AcSmFileReference
        Dim ref As New AcSmFileReference
        ref.InitNew(ss)
        ref.SetFileName(fileName)
        Return ref
    End Function

    Private Shared Function NewLayoutReference(ByVal owner As Object, ByVal fileName As String, ByVal name As String) As AcSmAcDbLayoutReference
        Dim ref As New AcSmAcDbLayoutReference
        ref.InitNew(owner)
        ref.SetFileName(fileName)
        ref.SetName(name)
        Return ref
    End Function

    Private Function NewBlockReference(ByVal name As String, ByVal fileName As String) As AcSmAcDbBlockRecordReference
        Dim ref As New AcSmAcDbBlockRecordReference
        ref.InitNew(ss)
        ref.SetFileName(fileName)
        ref.SetName(name)
        Return ref
    End Function
End Class
End Namespace
