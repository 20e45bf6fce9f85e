<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogSettings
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LblWorkGroup = New System.Windows.Forms.Label
        Me.TxtWorkGroup = New System.Windows.Forms.TextBox
        Me.LblUserName = New System.Windows.Forms.Label
        Me.TxtUserName = New System.Windows.Forms.TextBox
        Me.LblPassword = New System.Windows.Forms.Label
        Me.TxtPassword = New System.Windows.Forms.TextBox
        Me.LblReportsPath = New System.Windows.Forms.Label
        Me.TxtReportsPath = New System.Windows.Forms.TextBox
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'LblWorkGroup
        '
        Me.LblWorkGroup.AutoSize = True
        Me.LblWorkGroup.Location = New System.Drawing.Point(12, 15)
        Me.LblWorkGroup.Size = New System.Drawing.Size(90, 13)
        Me.LblWorkGroup.Text = "Workgroup"
        '
        'TxtWorkGroup
        '
        Me.TxtWorkGroup.Location = New System.Drawing.Point(108, 12)
        Me.TxtWorkGroup.Size = New System.Drawing.Size(220, 20)
        Me.TxtWorkGroup.TabIndex = 0
        '
        'LblUserName
        '
        Me.LblUserName.AutoSize = True
        Me.LblUserName.Location = New System.Drawing.Point(12, 41)
        Me.LblUserName.Size = New System.Drawing.Size(90, 13)
        Me.LblUserName.Text = "User name"
        '
        'TxtUserName
        '
        Me.TxtUserName.Location = New System.Drawing.Point(108, 38)
        Me.TxtUserName.Size = New System.Drawing.Size(220, 20)
        Me.TxtUserName.TabIndex = 1
        '
        'LblPassword
        '
        Me.LblPassword.AutoSize = True
        Me.LblPassword.Location = New System.Drawing.Point(12, 67)
        Me.LblPassword.Size = New System.Drawing.Size(90, 13)
        Me.LblPassword.Text = "Password"
        '
        'TxtPassword
        '
        Me.TxtPassword.Location = New System.Drawing.Point(108, 64)
        Me.TxtPassword.Size = New System.Drawing.Size(220, 20)
        Me.TxtPassword.TabIndex = 2
        Me.TxtPassword.UseSystemPasswordChar = True
        '
        'LblReportsPath
        '
        Me.LblReportsPath.AutoSize = True
        Me.LblReportsPath.Location = New System.Drawing.Point(12, 93)
        Me.LblReportsPath.Size = New System.Drawing.Size(90, 13)
        Me.LblReportsPath.Text = "Reports path"
        '
        'TxtReportsPath
        '
        Me.TxtReportsPath.Location = New System.Drawing.Point(108, 90)
        Me.TxtReportsPath.Size = New System.Drawing.Size(220, 20)
        Me.TxtReportsPath.TabIndex = 3
        '
        'OK_Button
        '
        Me.OK_Button.Location = New System.Drawing.Point(172, 124)
        Me.OK_Button.Size = New System.Drawing.Size(75, 23)
        Me.OK_Button.TabIndex = 4
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(253, 124)
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 23)
        Me.Cancel_Button.TabIndex = 5
        Me.Cancel_Button.Text = "Cancel"
        '
        'DialogSettings
        '
        Me.AcceptButton = Me.OK_Button
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(340, 159)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.LblWorkGroup, Me.TxtWorkGroup, Me.LblUserName, Me.TxtUserName, Me.LblPassword, Me.TxtPassword, Me.LblReportsPath, Me.TxtReportsPath, Me.OK_Button, Me.Cancel_Button})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Set Workgroup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblWorkGroup As System.Windows.Forms.Label
    Friend WithEvents TxtWorkGroup As System.Windows.Forms.TextBox
    Friend WithEvents LblUserName As System.Windows.Forms.Label
    Friend WithEvents TxtUserName As System.Windows.Forms.TextBox
    Friend WithEvents LblPassword As System.Windows.Forms.Label
    Friend WithEvents TxtPassword As System.Windows.Forms.TextBox
    Friend WithEvents LblReportsPath As System.Windows.Forms.Label
    Friend WithEvents TxtReportsPath As System.Windows.Forms.TextBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
