' Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices namespaces (AutoCAD can't be had
' here): the application (dialogs, system variables, documents) and the document collection.
' Host state (documents, system variables) is made on first use and kept for the process.

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public NotInheritable Class Application
        Private Shared ReadOnly sysVars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"ACADVER", "25.0s (LMS Tech)"}, {"CLAYER", "0"}}
        Private Shared ReadOnly docs As New DocumentCollection()

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return docs
            End Get
        End Property

        ''' <summary>Unknown names throw, as AutoCAD does.</summary>
        Public Shared Function GetSystemVariable(name As String) As Object
            If Not sysVars.ContainsKey(name) Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "Unknown system variable " & name)
            Return sysVars(name)
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            sysVars(name) = value
        End Sub

        ''' <summary>Lets Windows Forms process its pending messages.</summary>
        Public Shared Sub UpdateScreen()
            System.Windows.Forms.Application.DoEvents()
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public NotInheritable Class Application
        Public Shared Function ShowModalDialog(form As Form) As DialogResult
            Return form.ShowDialog()
        End Function

        Public Shared Sub ShowModelessDialog(form As Form)
            form.Show()
        End Sub
    End Class

    ''' <summary>The open documents; it starts with one unnamed document.</summary>
    Public Class DocumentCollection
        Implements IEnumerable
        Private ReadOnly docs As New List(Of Document)
        Private unnamedCount As Integer

        Friend Sub New()
            Add("")
        End Sub

        Public ReadOnly Property MdiActiveDocument As Document

        Public ReadOnly Property Count As Integer
            Get
                Return docs.Count
            End Get
        End Property

        ''' <summary>A new unnamed drawing (the template is only remembered), made active.</summary>
        Public Function Add(templateFileName As String) As Document
            unnamedCount += 1
            Return Activate(New Document(Me, "Drawing" & unnamedCount & ".dwg", False))
        End Function

        Private Function Activate(doc As Document) As Document
            docs.Add(doc)
            _MdiActiveDocument = doc
            Return doc
        End Function

        Friend Sub Remove(doc As Document)
            docs.Remove(doc)
            If _MdiActiveDocument Is doc Then _MdiActiveDocument = docs.LastOrDefault()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return docs.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class Document
        Private ReadOnly owner As DocumentCollection
        Public ReadOnly Property Name As String
        Public ReadOnly Property IsNamedDrawing As Boolean
        Public ReadOnly Property Editor As New EditorInput.Editor()

        Friend Sub New(owner As DocumentCollection, name As String, isNamed As Boolean)
            Me.owner = owner
            Me.Name = name
            IsNamedDrawing = isNamed
        End Sub

        Public Sub CloseAndDiscard()
            owner.Remove(Me)
        End Sub

        ''' <summary>Queues the text; the command line runs it after the current command returns.</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            CommandLine.Queue(command)
        End Sub
    End Class
End Namespace
