Namespace Toolbox
''' <summary>
''' Message boxes that can be held back: between Lock and Release the texts are queued and then
''' shown together in one box.
''' </summary>
Public Class MessageBoxX
    Private Shared queue As List(Of String)

    ''' <summary>
    ''' Starts queuing. With append False, texts left queued by an earlier Lock are dropped.
    ''' </summary>
    Public Shared Sub Lock(ByVal append As Boolean)
        If Not append OrElse queue Is Nothing Then queue = New List(Of String)
    End Sub

    ''' <summary>
    ''' Queues the text while locked, or shows it at once when not locked or when atOnce. A warning
    ''' box carries the warning icon; unique leaves out a text that is already queued.
    ''' </summary>
    Public Shared Sub Show(ByVal text As String, ByVal atOnce As Boolean, ByVal warning As Boolean, ByVal unique As Boolean)
        If queue Is Nothing OrElse atOnce Then
            MessageBox.Show(text, My.Application.Info.ProductName, MessageBoxButtons.OK, If(warning, MessageBoxIcon.Warning, MessageBoxIcon.None))
        ElseIf Not (unique AndAlso queue.Contains(text)) Then
            queue.Add(text)
        End If
    End Sub

    ''' <summary>
    ''' Shows what was queued in one box titled title (the product name when Nothing), or nothing
    ''' when none was, and ends queuing.
    ''' </summary>
    Public Shared Sub Release(ByVal title As String)
        If queue IsNot Nothing AndAlso queue.Count > 0 Then
            MessageBox.Show(String.Join(vbCrLf, queue), If(title, My.Application.Info.ProductName))
        End If
        queue = Nothing
    End Sub
End Class
End Namespace
