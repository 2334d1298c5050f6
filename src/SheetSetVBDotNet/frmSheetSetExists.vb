' Offers Overwrite, two Merge buttons and Cancel, and every handler here only closes the form.
' None of them stores which button was pressed.
Namespace SheetSetVBDotNet
Public Class frmSheetSetExists

    Private Sub cmdOverwrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOverwrite.Click
        Me.Close()
    End Sub

    Private Sub cmdMerge_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMerge.Click
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdMerge2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMerge2.Click
        Me.Close()
    End Sub
End Class
End Namespace
