Namespace Toolbox
''' <summary>
''' A small modeless progress form: a bar, the current message, a cancel button and the elapsed
''' time. The caller shows DisplayForm itself and closes it through Close.
''' </summary>
Public Class ProgressionBarX
    Public ReadOnly DisplayForm As New Form
    Private ReadOnly bar As New ProgressBar
    Private ReadOnly lbMessage As New Label
    Private ReadOnly cmdCancel As New Button
    Private ReadOnly lbTime As New Label
    Private ReadOnly started As Date = Date.Now

    Public Sub New(ByVal owner As Form)
        DisplayForm.Owner = owner
        DisplayForm.Text = My.Application.Info.ProductName
        DisplayForm.FormBorderStyle = FormBorderStyle.FixedToolWindow
        DisplayForm.ClientSize = New Size(400, 100)
        bar.SetBounds(10, 10, 380, 20)
        lbMessage.SetBounds(10, 40, 380, 20)
        lbTime.Name = Strings.StringTable.GetString316()
        lbTime.SetBounds(10, 70, 200, 20)
        cmdCancel.Name = Strings.StringTable.GetString315()
        cmdCancel.Text = "Cancel"
        cmdCancel.SetBounds(310, 68, 80, 25)
        DisplayForm.Controls.AddRange(New Control() {bar, lbMessage, lbTime, cmdCancel})
    End Sub

    Public Property DisableCancel As Boolean
        Get
            Return Not cmdCancel.Enabled
        End Get
        Set(ByVal value As Boolean)
            cmdCancel.Enabled = Not value
        End Set
    End Property

    Public Sub Running(ByVal message As String, ByVal percent As Integer)
        bar.Value = Math.Max(bar.Minimum, Math.Min(bar.Maximum, percent))
        lbMessage.Text = message
        lbTime.Text = (Date.Now - started).ToString("hh\:mm\:ss")
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Disposes the form: on Mono a plain Close is ignored while a dialog that ended by Hide
    ''' leaves the form disabled. The builder may call this more than once.
    ''' </summary>
    Public Sub Close()
        DisplayForm.Dispose()
    End Sub
End Class
End Namespace
