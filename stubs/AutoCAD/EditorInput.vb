' Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput namespace (AutoCAD can't be had here): the
' editor writes to standard output and reads its answers through the command line's input
' (queued SendStringToExecute lines first, then Console.In).
Imports Autodesk.AutoCAD.ApplicationServices

Namespace Autodesk.AutoCAD.EditorInput
    Public Enum PromptStatus
        Cancel = -5002
        None = 5000
        OK = 5100
    End Enum

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
        Friend Sub New(status As PromptStatus, result As String)
            Me.Status = status
            StringResult = result
        End Sub
    End Class

    Public MustInherit Class PromptOptions
        Public Property Message As String
        Protected Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptStringOptions
        Inherits PromptOptions
        Public Property AllowSpaces As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class KeywordCollection
        Inherits List(Of String)
    End Class

    Public Class PromptKeywordOptions
        Inherits PromptOptions
        Public ReadOnly Property Keywords As New KeywordCollection
        Public Property AppendKeywordsToMessage As Boolean
        Public Property AllowNone As Boolean
        Public Property AllowArbitraryInput As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class Editor
        Friend Sub New()
        End Sub

        ''' <summary>Writes the text as it is (its own line breaks start lines); parameters are String.Format ones.</summary>
        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            If parameter IsNot Nothing AndAlso parameter.Length > 0 Then message = String.Format(message, parameter)
            Console.Out.Write(message)
            Console.Out.Flush()
        End Sub

        ''' <summary>Prints the prompt and reads a line; without AllowSpaces the answer ends at its first space.</summary>
        Public Function GetString(options As PromptStringOptions) As PromptResult
            WriteMessage(options.Message)
            Dim line As String = CommandLine.ReadLine()
            If line Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
            If Not options.AllowSpaces Then
                line = line.TrimStart()
                Dim sp As Integer = line.IndexOf(" "c)
                If sp >= 0 Then line = line.Substring(0, sp)
            End If
            Return New PromptResult(PromptStatus.OK, line)
        End Function

        ''' <summary>A keyword (whole or a unique prefix, any case), Enter with AllowNone, or any text
        ''' with AllowArbitraryInput; anything else asks again. End of input cancels.</summary>
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Dim prompt As String = options.Message
            If options.AppendKeywordsToMessage AndAlso options.Keywords.Count > 0 Then
                prompt &= " [" & String.Join("/", options.Keywords) & "]: "
            End If
            Do
                WriteMessage(prompt)
                Dim line As String = CommandLine.ReadLine()
                If line Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
                line = line.Trim()
                If line = "" Then
                    If options.AllowNone Then Return New PromptResult(PromptStatus.None, "")
                    Continue Do
                End If
                Dim exact = options.Keywords.Where(Function(k) String.Equals(k, line, StringComparison.OrdinalIgnoreCase)).ToList()
                If exact.Count = 1 Then Return New PromptResult(PromptStatus.OK, exact(0))
                Dim prefixed = options.Keywords.Where(Function(k) k.StartsWith(line, StringComparison.OrdinalIgnoreCase)).ToList()
                If prefixed.Count = 1 Then Return New PromptResult(PromptStatus.OK, prefixed(0))
                If options.AllowArbitraryInput Then Return New PromptResult(PromptStatus.OK, line)
                Console.Out.WriteLine("Invalid option keyword.")
            Loop
        End Function
    End Class
End Namespace
