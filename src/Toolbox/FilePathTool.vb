Namespace Toolbox
Public Class FilePathTool
    Public Enum RelativePathFormat
        ''' <summary>.\file or ..\folder\file</summary>
        Dot
    End Enum

    ''' <summary>
    ''' The path of filePath relative to the folder of hostFile, in Windows form. Either may use
    ''' "\" or "/"; names are compared without regard to case. A path on another root is
    ''' returned as it is.
    ''' </summary>
    Public Shared Function FixPath2Relative(ByVal filePath As String, ByVal hostFile As String, ByVal format As RelativePathFormat) As String
        Dim target As String() = filePath.Replace("/"c, "\"c).Split("\"c)
        Dim hostParts As String() = hostFile.Replace("/"c, "\"c).Split("\"c)
        Dim folder As String() = hostParts.Take(hostParts.Length - 1).ToArray
        Dim common As Integer = 0
        While common < folder.Length AndAlso common < target.Length - 1 AndAlso String.Equals(folder(common), target(common), StringComparison.OrdinalIgnoreCase)
            common += 1
        End While
        If common = 0 Then Return filePath
        Dim rest As String = String.Join("\", target.Skip(common))
        If common = folder.Length Then Return ".\" & rest
        Return String.Concat(Enumerable.Repeat("..\", folder.Length - common)) & rest
    End Function
End Class
End Namespace
