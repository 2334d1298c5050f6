Namespace Toolbox
Public Class Commons1
    ''' <summary>
    ''' The number in a cell's text, with "." or "," as decimal mark. A text that is no number
    ''' gives 0, or raises a FormatException when throwIfNotNumber.
    ''' </summary>
    Public Shared Function ValX(ByVal text As String, ByVal throwIfNotNumber As Boolean) As Double
        Dim value As Double
        If Double.TryParse(text.Trim.Replace(","c, "."c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then Return value
        If throwIfNotNumber Then Throw New FormatException(text)
        Return 0
    End Function
End Class
End Namespace
