' Shows a message with Yes, No, Yes to All, No to All and Cancel buttons. YesNoToAllMode sets the
' text and layout, and any button click stores the matching answer in res and hides the form.
Namespace SheetSetVBDotNet
Public Class frmMessages
    ''' <summary>
    ''' Starts as Cancel, so dismissing the form without pressing a button leaves Cancel here.
    ''' </summary>
    Public res As YesNoToAll = YesNoToAll.Cancel
    Public Sub New()

        InitializeComponent()
    End Sub

    Public Enum YesNoToAll
        YesToAll
        NoToAll
        Yes
        No
        Cancel
    End Enum

    Public Sub YesNoToAllMode(Msg As String)
        CmdNo.Visible = True
        CmdNoToAll.Visible = True
        CmdYesToAll.Visible = True
        CmdOk.Visible = True
        CmdYes.Visible = True
        CmdOk.Text = "Cancel"

        txText.Text = Msg
        txText.BorderStyle = BorderStyle.None
        txText.ScrollBars = ScrollBars.None
        ' Grows the form by the gap between the text box's preferred and current sizes, so the
        ' borderless, unscrolled text is shown in full.
        Dim toHeight As Size = txText.GetPreferredSize(txText.Size)
        Me.Height += toHeight.Height - txText.Size.Height
        Me.Width += toHeight.Width - txText.Size.Width
        Me.Text = My.Application.Info.ProductName
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
    End Sub

    Private Sub cmdChoice_Click(sender As System.Object, e As System.EventArgs) Handles CmdNo.Click,
            CmdNoToAll.Click, CmdYes.Click, CmdYesToAll.Click, CmdOk.Click

        If sender Is CmdYesToAll Then
            res = YesNoToAll.YesToAll
        ElseIf sender Is CmdNoToAll Then
            res = YesNoToAll.NoToAll
        ElseIf sender Is CmdYes Then
            res = YesNoToAll.Yes
        ElseIf sender Is CmdNo Then
            res = YesNoToAll.No
        ElseIf sender Is CmdOk Then
            res = YesNoToAll.Cancel
        End If

        ' Hides rather than closes, so the caller can still read res after the dialog returns.
        Me.Hide()
    End Sub
End Class
End Namespace
