Namespace SheetSetVBDotNet
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMessages
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.CmdOk = New System.Windows.Forms.Button()
        Me.txText = New System.Windows.Forms.TextBox()
        Me.CmdYesToAll = New System.Windows.Forms.Button()
        Me.CmdNoToAll = New System.Windows.Forms.Button()
        Me.CmdYes = New System.Windows.Forms.Button()
        Me.CmdNo = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.CmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmdOk.Location = New System.Drawing.Point(583, 343)
        Me.CmdOk.Name = "cmdOK"
        Me.CmdOk.Size = New System.Drawing.Size(124, 37)
        Me.CmdOk.TabIndex = 0
        Me.CmdOk.Text = "OK"
        Me.CmdOk.UseVisualStyleBackColor = True
        '
        'txText
        '
        Me.txText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txText.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txText.Location = New System.Drawing.Point(12, 14)
        Me.txText.Multiline = True
        Me.txText.Name = "txText"
        Me.txText.ReadOnly = True
        Me.txText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txText.Size = New System.Drawing.Size(694, 319)
        Me.txText.TabIndex = 1
        Me.txText.Text = "This is a text area."
        '
        'cmdYesToAll
        '
        Me.CmdYesToAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmdYesToAll.Location = New System.Drawing.Point(21, 343)
        Me.CmdYesToAll.Name = "cmdYesToAll"
        Me.CmdYesToAll.Size = New System.Drawing.Size(124, 37)
        Me.CmdYesToAll.TabIndex = 2
        Me.CmdYesToAll.Text = "Yes to all"
        Me.CmdYesToAll.UseVisualStyleBackColor = True
        Me.CmdYesToAll.Visible = False
        '
        'cmdNoToAll
        '
        Me.CmdNoToAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmdNoToAll.Location = New System.Drawing.Point(160, 343)
        Me.CmdNoToAll.Name = "cmdNoToAll"
        Me.CmdNoToAll.Size = New System.Drawing.Size(124, 37)
        Me.CmdNoToAll.TabIndex = 3
        Me.CmdNoToAll.Text = "No to all"
        Me.CmdNoToAll.UseVisualStyleBackColor = True
        Me.CmdNoToAll.Visible = False
        '
        'cmdYes
        '
        Me.CmdYes.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmdYes.Location = New System.Drawing.Point(301, 343)
        Me.CmdYes.Name = "cmdYes"
        Me.CmdYes.Size = New System.Drawing.Size(124, 37)
        Me.CmdYes.TabIndex = 4
        Me.CmdYes.Text = "Yes"
        Me.CmdYes.UseVisualStyleBackColor = True
        Me.CmdYes.Visible = False
        '
        'cmdNo
        '
        Me.CmdNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmdNo.Location = New System.Drawing.Point(442, 343)
        Me.CmdNo.Name = "cmdNo"
        Me.CmdNo.Size = New System.Drawing.Size(124, 37)
        Me.CmdNo.TabIndex = 5
        Me.CmdNo.Text = "No"
        Me.CmdNo.UseVisualStyleBackColor = True
        Me.CmdNo.Visible = False
        '
        'frmMessages
        '
        Me.AcceptButton = Me.CmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(719, 392)
        Me.Controls.Add(Me.CmdNo)
        Me.Controls.Add(Me.CmdYes)
        Me.Controls.Add(Me.CmdNoToAll)
        Me.Controls.Add(Me.CmdYesToAll)
        Me.Controls.Add(Me.txText)
        Me.Controls.Add(Me.CmdOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MinimumSize = New System.Drawing.Size(735, 250)
        Me.Name = "frmMessages"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "TORRERO Message"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CmdOk As System.Windows.Forms.Button
    Public WithEvents txText As System.Windows.Forms.TextBox
    Friend WithEvents CmdYesToAll As System.Windows.Forms.Button
    Friend WithEvents CmdNoToAll As System.Windows.Forms.Button
    Friend WithEvents CmdYes As System.Windows.Forms.Button
    Friend WithEvents CmdNo As System.Windows.Forms.Button
End Class
End Namespace
