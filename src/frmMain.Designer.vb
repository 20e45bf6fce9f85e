<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer
        Me.GridDefs = New System.Windows.Forms.DataGridView
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.SplitContainer4 = New System.Windows.Forms.SplitContainer
        Me.BtnSchedule = New System.Windows.Forms.RadioButton
        Me.lblImport = New System.Windows.Forms.Label
        Me.BtnArchive = New System.Windows.Forms.RadioButton
        Me.BtnAllocate = New System.Windows.Forms.RadioButton
        Me.BtnIdle2 = New System.Windows.Forms.RadioButton
        Me.btnBrules = New System.Windows.Forms.RadioButton
        Me.BtnImport = New System.Windows.Forms.RadioButton
        Me.BtnIdle1 = New System.Windows.Forms.RadioButton
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.cmdSetWorkGroup = New System.Windows.Forms.Button
        Me.WorkGroupBox = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.statusBoxWeb = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmdRefresh = New System.Windows.Forms.Button
        Me.CmdStartStop = New System.Windows.Forms.Button
        Me.StatusBoxDB = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.TextBox5 = New System.Windows.Forms.TextBox
        Me.GridLog = New System.Windows.Forms.DataGridView
        Me.TextBox6 = New System.Windows.Forms.TextBox
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.Grid1 = New System.Windows.Forms.DataGridView
        Me.TextBox3 = New System.Windows.Forms.TextBox
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.LblMsg = New System.Windows.Forms.ToolStripStatusLabel
        Me.MainLoop = New System.Windows.Forms.Timer(Me.components)
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column6 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column5 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        CType(Me.GridDefs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer4.Panel1.SuspendLayout()
        Me.SplitContainer4.Panel2.SuspendLayout()
        Me.SplitContainer4.SuspendLayout()
        CType(Me.GridLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.Grid1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer3)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Panel2.Controls.Add(Me.StatusStrip1)
        Me.SplitContainer1.Size = New System.Drawing.Size(945, 445)
        Me.SplitContainer1.SplitterDistance = 164
        Me.SplitContainer1.TabIndex = 0
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Name = "SplitContainer3"
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.GridDefs)
        Me.SplitContainer3.Panel1.Controls.Add(Me.TextBox2)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.SplitContainer4)
        Me.SplitContainer3.Size = New System.Drawing.Size(945, 164)
        Me.SplitContainer3.SplitterDistance = 395
        Me.SplitContainer3.TabIndex = 0
        '
        'GridDefs
        '
        Me.GridDefs.AllowUserToAddRows = False
        Me.GridDefs.AllowUserToDeleteRows = False
        Me.GridDefs.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.GridDefs.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2, Me.Column3})
        Me.GridDefs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridDefs.Location = New System.Drawing.Point(0, 20)
        Me.GridDefs.Name = "GridDefs"
        Me.GridDefs.Size = New System.Drawing.Size(395, 144)
        Me.GridDefs.TabIndex = 2
        '
        'TextBox2
        '
        Me.TextBox2.Dock = System.Windows.Forms.DockStyle.Top
        Me.TextBox2.Location = New System.Drawing.Point(0, 0)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.ReadOnly = True
        Me.TextBox2.Size = New System.Drawing.Size(395, 20)
        Me.TextBox2.TabIndex = 1
        Me.TextBox2.TabStop = False
        Me.TextBox2.Text = "Measurement Definitions"
        Me.TextBox2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'SplitContainer4
        '
        Me.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer4.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer4.Name = "SplitContainer4"
        '
        'SplitContainer4.Panel1
        '
        Me.SplitContainer4.Panel1.Controls.Add(Me.BtnSchedule)
        Me.SplitContainer4.Panel1.Controls.Add(Me.lblImport)
        Me.SplitContainer4.Panel1.Controls.Add(Me.BtnArchive)
        Me.SplitContainer4.Panel1.Controls.Add(Me.BtnAllocate)
        Me.SplitContainer4.Panel1.Controls.Add(Me.BtnIdle2)
        Me.SplitContainer4.Panel1.Controls.Add(Me.btnBrules)
        Me.SplitContainer4.Panel1.Controls.Add(Me.BtnImport)
        Me.SplitContainer4.Panel1.Controls.Add(Me.BtnIdle1)
        Me.SplitContainer4.Panel1.Controls.Add(Me.TextBox1)
        '
        'SplitContainer4.Panel2
        '
        Me.SplitContainer4.Panel2.Controls.Add(Me.cmdSetWorkGroup)
        Me.SplitContainer4.Panel2.Controls.Add(Me.CmdStartStop)
        Me.SplitContainer4.Panel2.Controls.Add(Me.TextBox5)
        Me.SplitContainer4.Panel2.Controls.Add(Me.WorkGroupBox)
        Me.SplitContainer4.Panel2.Controls.Add(Me.Label1)
        Me.SplitContainer4.Panel2.Controls.Add(Me.StatusBoxDB)
        Me.SplitContainer4.Panel2.Controls.Add(Me.Label3)
        Me.SplitContainer4.Panel2.Controls.Add(Me.cmdRefresh)
        Me.SplitContainer4.Panel2.Controls.Add(Me.Label2)
        Me.SplitContainer4.Panel2.Controls.Add(Me.statusBoxWeb)
        Me.SplitContainer4.Size = New System.Drawing.Size(546, 164)
        Me.SplitContainer4.SplitterDistance = 156
        Me.SplitContainer4.TabIndex = 0
        '
        'BtnSchedule
        '
        Me.BtnSchedule.AutoSize = True
        Me.BtnSchedule.Location = New System.Drawing.Point(17, 113)
        Me.BtnSchedule.Name = "BtnSchedule"
        Me.BtnSchedule.Size = New System.Drawing.Size(87, 17)
        Me.BtnSchedule.TabIndex = 14
        Me.BtnSchedule.Text = "Re-Schedule"
        Me.BtnSchedule.UseVisualStyleBackColor = True
        '
        'lblImport
        '
        Me.lblImport.AutoSize = True
        Me.lblImport.Location = New System.Drawing.Point(98, 69)
        Me.lblImport.Name = "lblImport"
        Me.lblImport.Size = New System.Drawing.Size(16, 13)
        Me.lblImport.TabIndex = 13
        Me.lblImport.Text = "..."
        '
        'BtnArchive
        '
        Me.BtnArchive.AutoSize = True
        Me.BtnArchive.Location = New System.Drawing.Point(17, 136)
        Me.BtnArchive.Name = "BtnArchive"
        Me.BtnArchive.Size = New System.Drawing.Size(69, 17)
        Me.BtnArchive.TabIndex = 12
        Me.BtnArchive.Text = "Archiving"
        Me.BtnArchive.UseVisualStyleBackColor = True
        '
        'BtnAllocate
        '
        Me.BtnAllocate.AutoSize = True
        Me.BtnAllocate.Location = New System.Drawing.Point(17, 90)
        Me.BtnAllocate.Name = "BtnAllocate"
        Me.BtnAllocate.Size = New System.Drawing.Size(63, 17)
        Me.BtnAllocate.TabIndex = 11
        Me.BtnAllocate.Text = "Allocate"
        Me.BtnAllocate.UseVisualStyleBackColor = True
        '
        'BtnIdle2
        '
        Me.BtnIdle2.AutoSize = True
        Me.BtnIdle2.Location = New System.Drawing.Point(17, 31)
        Me.BtnIdle2.Name = "BtnIdle2"
        Me.BtnIdle2.Size = New System.Drawing.Size(14, 13)
        Me.BtnIdle2.TabIndex = 9
        Me.BtnIdle2.UseVisualStyleBackColor = True
        '
        'btnBrules
        '
        Me.btnBrules.AutoSize = True
        Me.btnBrules.Location = New System.Drawing.Point(17, 67)
        Me.btnBrules.Name = "btnBrules"
        Me.btnBrules.Size = New System.Drawing.Size(75, 17)
        Me.btnBrules.TabIndex = 8
        Me.btnBrules.Text = "Completed"
        Me.btnBrules.UseVisualStyleBackColor = True
        '
        'BtnImport
        '
        Me.BtnImport.AutoSize = True
        Me.BtnImport.Location = New System.Drawing.Point(17, 48)
        Me.BtnImport.Name = "BtnImport"
        Me.BtnImport.Size = New System.Drawing.Size(54, 17)
        Me.BtnImport.TabIndex = 7
        Me.BtnImport.Text = "Import"
        Me.BtnImport.UseVisualStyleBackColor = True
        '
        'BtnIdle1
        '
        Me.BtnIdle1.AutoSize = True
        Me.BtnIdle1.Checked = True
        Me.BtnIdle1.Location = New System.Drawing.Point(37, 29)
        Me.BtnIdle1.Name = "BtnIdle1"
        Me.BtnIdle1.Size = New System.Drawing.Size(42, 17)
        Me.BtnIdle1.TabIndex = 6
        Me.BtnIdle1.TabStop = True
        Me.BtnIdle1.Text = "Idle"
        Me.BtnIdle1.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TextBox1.Location = New System.Drawing.Point(0, 0)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(156, 20)
        Me.TextBox1.TabIndex = 5
        Me.TextBox1.TabStop = False
        Me.TextBox1.Text = "Current Activity"
        Me.TextBox1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'cmdSetWorkGroup
        '
        Me.cmdSetWorkGroup.Location = New System.Drawing.Point(89, 71)
        Me.cmdSetWorkGroup.Name = "cmdSetWorkGroup"
        Me.cmdSetWorkGroup.Size = New System.Drawing.Size(97, 23)
        Me.cmdSetWorkGroup.TabIndex = 15
        Me.cmdSetWorkGroup.Text = "Set Workgroup"
        Me.cmdSetWorkGroup.UseVisualStyleBackColor = True
        '
        'WorkGroupBox
        '
        Me.WorkGroupBox.Location = New System.Drawing.Point(89, 48)
        Me.WorkGroupBox.Name = "WorkGroupBox"
        Me.WorkGroupBox.ReadOnly = True
        Me.WorkGroupBox.Size = New System.Drawing.Size(97, 20)
        Me.WorkGroupBox.TabIndex = 14
        Me.WorkGroupBox.TabStop = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(7, 51)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(62, 13)
        Me.Label3.TabIndex = 13
        Me.Label3.Text = "WorkGroup"
        '
        'statusBoxWeb
        '
        Me.statusBoxWeb.Location = New System.Drawing.Point(196, 24)
        Me.statusBoxWeb.Name = "statusBoxWeb"
        Me.statusBoxWeb.ReadOnly = True
        Me.statusBoxWeb.Size = New System.Drawing.Size(176, 20)
        Me.statusBoxWeb.TabIndex = 12
        Me.statusBoxWeb.TabStop = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 76)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(69, 13)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Web Service"
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Location = New System.Drawing.Point(196, 59)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(81, 35)
        Me.cmdRefresh.TabIndex = 10
        Me.cmdRefresh.Text = "Refresh Definitions"
        Me.cmdRefresh.UseVisualStyleBackColor = True
        '
        'CmdStartStop
        '
        Me.CmdStartStop.Location = New System.Drawing.Point(291, 59)
        Me.CmdStartStop.Name = "CmdStartStop"
        Me.CmdStartStop.Size = New System.Drawing.Size(81, 35)
        Me.CmdStartStop.TabIndex = 9
        Me.CmdStartStop.Text = "Stop Engine"
        Me.CmdStartStop.UseVisualStyleBackColor = True
        '
        'StatusBoxDB
        '
        Me.StatusBoxDB.Location = New System.Drawing.Point(89, 24)
        Me.StatusBoxDB.Name = "StatusBoxDB"
        Me.StatusBoxDB.ReadOnly = True
        Me.StatusBoxDB.Size = New System.Drawing.Size(97, 20)
        Me.StatusBoxDB.TabIndex = 8
        Me.StatusBoxDB.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 13)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Database"
        '
        'TextBox5
        '
        Me.TextBox5.Dock = System.Windows.Forms.DockStyle.Top
        Me.TextBox5.Location = New System.Drawing.Point(0, 0)
        Me.TextBox5.Name = "TextBox5"
        Me.TextBox5.ReadOnly = True
        Me.TextBox5.Size = New System.Drawing.Size(386, 20)
        Me.TextBox5.TabIndex = 6
        Me.TextBox5.TabStop = False
        Me.TextBox5.Text = "Status"
        Me.TextBox5.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'GridLog
        '
        Me.GridLog.AllowUserToAddRows = False
        Me.GridLog.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.GridLog.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column4, Me.Column6, Me.Column5})
        Me.GridLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridLog.Location = New System.Drawing.Point(0, 20)
        Me.GridLog.Name = "GridLog"
        Me.GridLog.ReadOnly = True
        Me.GridLog.Size = New System.Drawing.Size(945, 113)
        Me.GridLog.TabIndex = 7
        '
        'TextBox6
        '
        Me.TextBox6.Dock = System.Windows.Forms.DockStyle.Top
        Me.TextBox6.Location = New System.Drawing.Point(0, 0)
        Me.TextBox6.Name = "TextBox6"
        Me.TextBox6.ReadOnly = True
        Me.TextBox6.Size = New System.Drawing.Size(945, 20)
        Me.TextBox6.TabIndex = 6
        Me.TextBox6.TabStop = False
        Me.TextBox6.Text = "Event Log"
        Me.TextBox6.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.Grid1)
        Me.SplitContainer2.Panel1.Controls.Add(Me.TextBox3)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.GridLog)
        Me.SplitContainer2.Panel2.Controls.Add(Me.TextBox6)
        Me.SplitContainer2.Size = New System.Drawing.Size(945, 255)
        Me.SplitContainer2.SplitterDistance = 118
        Me.SplitContainer2.TabIndex = 1
        '
        'Grid1
        '
        Me.Grid1.AllowUserToAddRows = False
        Me.Grid1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.Grid1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Grid1.Location = New System.Drawing.Point(0, 20)
        Me.Grid1.Name = "Grid1"
        Me.Grid1.Size = New System.Drawing.Size(945, 98)
        Me.Grid1.TabIndex = 4
        '
        'TextBox3
        '
        Me.TextBox3.Dock = System.Windows.Forms.DockStyle.Top
        Me.TextBox3.Location = New System.Drawing.Point(0, 0)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.ReadOnly = True
        Me.TextBox3.Size = New System.Drawing.Size(945, 20)
        Me.TextBox3.TabIndex = 3
        Me.TextBox3.TabStop = False
        Me.TextBox3.Text = "Measurements / Imports"
        Me.TextBox3.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LblMsg})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 255)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(945, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'LblMsg
        '
        Me.LblMsg.Name = "LblMsg"
        Me.LblMsg.Size = New System.Drawing.Size(16, 17)
        Me.LblMsg.Text = "..."
        '
        'MainLoop
        '
        Me.MainLoop.Interval = 1000
        '
        'Column1
        '
        Me.Column1.HeaderText = "ID"
        Me.Column1.Name = "Column1"
        Me.Column1.ReadOnly = True
        Me.Column1.Width = 30
        '
        'Column2
        '
        Me.Column2.HeaderText = "Name"
        Me.Column2.Name = "Column2"
        Me.Column2.ReadOnly = True
        Me.Column2.Width = 200
        '
        'Column3
        '
        Me.Column3.HeaderText = "Last Date"
        Me.Column3.Name = "Column3"
        '
        'Column4
        '
        DataGridViewCellStyle1.Format = "G"
        DataGridViewCellStyle1.NullValue = Nothing
        Me.Column4.DefaultCellStyle = DataGridViewCellStyle1
        Me.Column4.HeaderText = "Date"
        Me.Column4.Name = "Column4"
        Me.Column4.ReadOnly = True
        '
        'Column6
        '
        Me.Column6.HeaderText = "Activity"
        Me.Column6.Name = "Column6"
        Me.Column6.ReadOnly = True
        Me.Column6.Width = 150
        '
        'Column5
        '
        Me.Column5.HeaderText = "Event"
        Me.Column5.Name = "Column5"
        Me.Column5.ReadOnly = True
        Me.Column5.Width = 620
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(945, 445)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Flow Engine"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel1.PerformLayout()
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.ResumeLayout(False)
        CType(Me.GridDefs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer4.Panel1.ResumeLayout(False)
        Me.SplitContainer4.Panel1.PerformLayout()
        Me.SplitContainer4.Panel2.ResumeLayout(False)
        Me.SplitContainer4.Panel2.PerformLayout()
        Me.SplitContainer4.ResumeLayout(False)
        CType(Me.GridLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.PerformLayout()
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.Panel2.PerformLayout()
        Me.SplitContainer2.ResumeLayout(False)
        CType(Me.Grid1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer3 As System.Windows.Forms.SplitContainer
    Friend WithEvents GridDefs As System.Windows.Forms.DataGridView
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents SplitContainer4 As System.Windows.Forms.SplitContainer
    Friend WithEvents BtnIdle2 As System.Windows.Forms.RadioButton
    Friend WithEvents btnBrules As System.Windows.Forms.RadioButton
    Friend WithEvents BtnImport As System.Windows.Forms.RadioButton
    Friend WithEvents BtnIdle1 As System.Windows.Forms.RadioButton
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents GridLog As System.Windows.Forms.DataGridView
    Friend WithEvents BtnArchive As System.Windows.Forms.RadioButton
    Friend WithEvents BtnAllocate As System.Windows.Forms.RadioButton
    Friend WithEvents lblImport As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdRefresh As System.Windows.Forms.Button
    Friend WithEvents CmdStartStop As System.Windows.Forms.Button
    Friend WithEvents StatusBoxDB As System.Windows.Forms.TextBox
    Friend WithEvents MainLoop As System.Windows.Forms.Timer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents Grid1 As System.Windows.Forms.DataGridView
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents LblMsg As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents statusBoxWeb As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents BtnSchedule As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdSetWorkGroup As System.Windows.Forms.Button
    Friend WithEvents WorkGroupBox As System.Windows.Forms.TextBox
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column5 As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
