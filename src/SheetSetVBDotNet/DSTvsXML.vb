Imports ACSMCOMPONENTS24Lib
Imports Strings

Namespace SheetSetVBDotNet
''' <summary>
''' Converts a sheet set file to its XML twin (X.dst to X.xml) and back. The byte substitution
''' (each byte Xor &amp;H5A) is the one of the Sheet Set Manager stand-in, not AutoCAD's.
''' </summary>
Public Class DSTvsXML
    Private Const Key As Byte = &H5A

    Private Shared Sub Substitute(ByVal fromFile As String, ByVal toFile As String)
        Dim bytes As Byte() = File.ReadAllBytes(fromFile)
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = bytes(i) Xor Key
        Next
        File.WriteAllBytes(toFile, bytes)
    End Sub

    ''' <summary>
    ''' Writes X.xml beside X.dst. With unlockFirst the sheet set is first closed in the Sheet Set
    ''' Manager. A failure is added to messages and gives False.
    ''' </summary>
    Public Shared Function ConvertDST(ByVal dstFile As String, ByRef messages As String, ByVal unlockFirst As Boolean) As Boolean
        Try
            If unlockFirst Then UnlockDstFile(dstFile)
            Substitute(dstFile, dstFile.Substring(0, dstFile.Length - 3) & StringTable.GetString25())
            Return True
        Catch ex As System.Exception
            messages &= StringTable.GetString18() & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the XML back as a sheet set file. Returns GetString14, or the error text.
    ''' </summary>
    Public Shared Function XMLtoDST(ByVal xmlFile As String, ByVal dstFile As String) As String
        Try
            Substitute(xmlFile, dstFile)
            Return StringTable.GetString14()
        Catch ex As System.Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Closes the sheet set when the Sheet Set Manager holds that file open.
    ''' </summary>
    Public Shared Sub UnlockDstFile(ByVal dstFile As String)
        Dim mgr As New AcSmSheetSetMgr
        Dim db As AcSmDatabase = mgr.FindOpenDatabase(dstFile)
        If db IsNot Nothing Then mgr.Close(db)
    End Sub
End Class
End Namespace
