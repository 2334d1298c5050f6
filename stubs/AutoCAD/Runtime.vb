' Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime namespace (AutoCAD can't be had here):
' the command attribute, the extension-application interface, error statuses and the exception.
Namespace Autodesk.AutoCAD.Runtime

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Session = &H200000
    End Enum

    ''' <summary>Marks a method as a command; the command line runs it when its global name is typed.</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GroupName As String
        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags
        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.GroupName = groupName
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub
    End Class

    ''' <summary>Classes of a plug-in implementing this get Initialize when loaded, Terminate at exit.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    ''' <summary>Only the statuses the plug-in raises (CreateInvalidName, FileAccessErr) and those the stand-in raises.</summary>
    Public Enum ErrorStatus
        OK = 0
        InvalidInput = 3
        NullObjectId = 16
        KeyNotFound = 22
        DuplicateKey = 23
        WrongDatabase = 35
        NotOpenForRead = 44
        BadDwgHeader = 314
        CreateInvalidName = 338
        FileAccessErr = 362
        CantOpenFile = 364
    End Enum

    Public Class Exception
        Inherits System.Exception
        Public ReadOnly Property ErrorStatus As ErrorStatus
        Public Sub New(status As ErrorStatus)
            Me.New(status, status.ToString())
        End Sub
        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(message)
            ErrorStatus = status
        End Sub
    End Class
End Namespace
