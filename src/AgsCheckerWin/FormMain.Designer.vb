<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(FormMain))
        pnlTop = New Panel()
        btnAdd = New Button()
        btnClear = New Button()
        btnRun = New Button()
        btnExport = New Button()
        btnReport = New Button()
        btnOpenFolder = New Button()
        cboExportLevel = New ComboBox()
        exportMenu = New ContextMenuStrip(components)
        mnuError = New ToolStripMenuItem()
        mnuWarning = New ToolStripMenuItem()
        mnuInfo = New ToolStripMenuItem()
        btnAbout = New Button()
        lblFormat = New Label()
        cboFormat = New ComboBox()
        pnlBody = New Panel()
        split = New SplitContainer()
        lstFiles = New ListBox()
        grid = New DataGridView()
        colFormat = New DataGridViewTextBoxColumn()
        colSeverity = New DataGridViewTextBoxColumn()
        colRule = New DataGridViewTextBoxColumn()
        colGroup = New DataGridViewTextBoxColumn()
        colLine = New DataGridViewTextBoxColumn()
        colField = New DataGridViewTextBoxColumn()
        colMessage = New DataGridViewTextBoxColumn()
        colValue = New DataGridViewTextBoxColumn()
        colFile = New DataGridViewTextBoxColumn()
        status = New StatusStrip()
        lblStatus = New ToolStripStatusLabel()
        lblDeveloper = New ToolStripStatusLabel()
        spacer = New ToolStripStatusLabel()
        progress = New ToolStripProgressBar()
        ToolTip1 = New ToolTip(components)
        pnlTop.SuspendLayout()
        exportMenu.SuspendLayout()
        pnlBody.SuspendLayout()
        CType(split, ComponentModel.ISupportInitialize).BeginInit()
        split.Panel1.SuspendLayout()
        split.Panel2.SuspendLayout()
        split.SuspendLayout()
        CType(grid, ComponentModel.ISupportInitialize).BeginInit()
        status.SuspendLayout()
        SuspendLayout()
        ' pnlTop
        pnlTop.Controls.Add(btnAdd)
        pnlTop.Controls.Add(btnClear)
        pnlTop.Controls.Add(btnRun)
        pnlTop.Controls.Add(btnExport)
        pnlTop.Controls.Add(btnReport)
        pnlTop.Controls.Add(btnOpenFolder)
        pnlTop.Controls.Add(cboExportLevel)
        pnlTop.Controls.Add(btnAbout)
        pnlTop.Controls.Add(lblFormat)
        pnlTop.Controls.Add(cboFormat)
        pnlTop.Dock = DockStyle.Top
        pnlTop.Location = New Point(0, 0)
        pnlTop.Name = "pnlTop"
        pnlTop.Padding = New Padding(12, 8, 12, 4)
        pnlTop.Size = New Size(1057, 76)
        pnlTop.TabIndex = 0
        ' btnAdd
        btnAdd.Location = New Point(12, 10)
        btnAdd.Name = "btnAdd"
        btnAdd.Size = New Size(154, 26)
        btnAdd.TabIndex = 0
        btnAdd.Text = "Add AGS files..."
        ToolTip1.SetToolTip(btnAdd, "Add one or more AGS files for validation and checking.")
        btnAdd.UseVisualStyleBackColor = True
        ' btnClear
        btnClear.Location = New Point(172, 10)
        btnClear.Name = "btnClear"
        btnClear.Size = New Size(72, 26)
        btnClear.TabIndex = 1
        btnClear.Text = "Clear"
        ToolTip1.SetToolTip(btnClear, "Clear the file list and remove all current validation results.")
        btnClear.UseVisualStyleBackColor = True
        ' btnRun
        btnRun.Location = New Point(250, 10)
        btnRun.Name = "btnRun"
        btnRun.Size = New Size(96, 26)
        btnRun.TabIndex = 2
        btnRun.Text = "Run Checks"
        ToolTip1.SetToolTip(btnRun, "Run AGS validation checks and identify Errors, Warnings and Information messages.")
        btnRun.UseVisualStyleBackColor = True
        ' btnExport
        btnExport.Location = New Point(360, 10)
        btnExport.Name = "btnExport"
        btnExport.Size = New Size(98, 26)
        btnExport.TabIndex = 3
        btnExport.Text = "Export CSV"
        ToolTip1.SetToolTip(btnExport, "Export selected validation results to a CSV file.")
        btnExport.UseVisualStyleBackColor = True
        ' btnReport
        btnReport.Location = New Point(464, 10)
        btnReport.Name = "btnReport"
        btnReport.Size = New Size(110, 26)
        btnReport.TabIndex = 4
        btnReport.Text = "Generate Report"
        ToolTip1.SetToolTip(btnReport, "Generate TXT and PDF validation reports using selected report levels.")
        btnReport.UseVisualStyleBackColor = True
        ' btnOpenFolder
        btnOpenFolder.Location = New Point(580, 10)
        btnOpenFolder.Name = "btnOpenFolder"
        btnOpenFolder.Size = New Size(126, 26)
        btnOpenFolder.TabIndex = 5
        btnOpenFolder.Text = "Open File Folder"
        ToolTip1.SetToolTip(btnOpenFolder, "Open the folder containing the selected AGS file.")
        btnOpenFolder.UseVisualStyleBackColor = True
        ' cboExportLevel
        cboExportLevel.ContextMenuStrip = exportMenu
        cboExportLevel.DropDownStyle = ComboBoxStyle.DropDownList
        cboExportLevel.FormattingEnabled = True
        cboExportLevel.Items.AddRange(New Object() {"Export Levels"})
        cboExportLevel.Location = New Point(712, 11)
        cboExportLevel.Name = "cboExportLevel"
        cboExportLevel.Size = New Size(150, 21)
        cboExportLevel.TabIndex = 6
        ToolTip1.SetToolTip(cboExportLevel, "Check the result types (Error, Warning, Information) to include in exported CSV and PDF reports.")
        ' exportMenu
        exportMenu.Items.AddRange(New ToolStripItem() {mnuError, mnuWarning, mnuInfo})
        exportMenu.Name = "exportMenu"
        exportMenu.Size = New Size(138, 70)
        ' mnuError
        mnuError.Checked = True
        mnuError.CheckOnClick = True
        mnuError.CheckState = CheckState.Checked
        mnuError.Name = "mnuError"
        mnuError.Size = New Size(137, 22)
        mnuError.Text = "Error"
        ' mnuWarning
        mnuWarning.Checked = True
        mnuWarning.CheckOnClick = True
        mnuWarning.CheckState = CheckState.Checked
        mnuWarning.Name = "mnuWarning"
        mnuWarning.Size = New Size(137, 22)
        mnuWarning.Text = "Warning"
        ' mnuInfo
        mnuInfo.Checked = True
        mnuInfo.CheckOnClick = True
        mnuInfo.CheckState = CheckState.Checked
        mnuInfo.Name = "mnuInfo"
        mnuInfo.Size = New Size(137, 22)
        mnuInfo.Text = "Information"
        ' btnAbout
        btnAbout.Location = New Point(868, 10)
        btnAbout.Name = "btnAbout"
        btnAbout.Size = New Size(83, 26)
        btnAbout.TabIndex = 7
        btnAbout.Text = "About..."
        ToolTip1.SetToolTip(btnAbout, "View application version, update history and product information.")
        btnAbout.UseVisualStyleBackColor = True
        ' lblFormat
        lblFormat.AutoSize = True
        lblFormat.Location = New Point(12, 51)
        lblFormat.Name = "lblFormat"
        lblFormat.Size = New Size(72, 13)
        lblFormat.TabIndex = 8
        lblFormat.Text = "AGS format:"
        ' cboFormat
        cboFormat.DropDownStyle = ComboBoxStyle.DropDownList
        cboFormat.FormattingEnabled = True
        cboFormat.Items.AddRange(New Object() {"Automatic (recommended)", "AGS 3.1", "AGS 4.1.1", "AGS 4.2"})
        cboFormat.Location = New Point(90, 47)
        cboFormat.Name = "cboFormat"
        cboFormat.Size = New Size(184, 21)
        cboFormat.TabIndex = 9
        ToolTip1.SetToolTip(cboFormat, "Automatic detects AGS 3.1, AGS 4.1.1 or AGS 4.2 independently for each file. Use a fixed format to reject files of another version.")
        ' pnlBody
        pnlBody.Controls.Add(split)
        pnlBody.Dock = DockStyle.Fill
        pnlBody.Location = New Point(0, 76)
        pnlBody.Name = "pnlBody"
        pnlBody.Padding = New Padding(12, 0, 12, 8)
        pnlBody.Size = New Size(1057, 492)
        pnlBody.TabIndex = 3
        ' split
        split.Dock = DockStyle.Fill
        split.Location = New Point(12, 0)
        split.Name = "split"
        ' split.Panel1
        split.Panel1.Controls.Add(lstFiles)
        split.Panel1MinSize = 0
        ' split.Panel2
        split.Panel2.Controls.Add(grid)
        split.Panel2MinSize = 0
        split.Size = New Size(1033, 484)
        split.SplitterDistance = 343
        split.TabIndex = 1
        ' lstFiles
        lstFiles.BorderStyle = BorderStyle.FixedSingle
        lstFiles.Dock = DockStyle.Fill
        lstFiles.IntegralHeight = False
        lstFiles.Location = New Point(0, 0)
        lstFiles.Name = "lstFiles"
        lstFiles.Size = New Size(343, 484)
        lstFiles.TabIndex = 0
        ' grid
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.BackgroundColor = SystemColors.Window
        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grid.Columns.AddRange(New DataGridViewColumn() {colFormat, colSeverity, colRule, colGroup, colLine, colField, colMessage, colValue, colFile})
        grid.Dock = DockStyle.Fill
        grid.Location = New Point(0, 0)
        grid.MultiSelect = False
        grid.Name = "grid"
        grid.ReadOnly = True
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.Size = New Size(686, 484)
        grid.TabIndex = 0
        ' colFormat
        colFormat.FillWeight = 65F
        colFormat.HeaderText = "Format"
        colFormat.Name = "colFormat"
        colFormat.ReadOnly = True
        ' colSeverity
        colSeverity.FillWeight = 70F
        colSeverity.HeaderText = "Severity"
        colSeverity.Name = "colSeverity"
        colSeverity.ReadOnly = True
        ' colRule
        colRule.FillWeight = 70F
        colRule.HeaderText = "Rule"
        colRule.Name = "colRule"
        colRule.ReadOnly = True
        ' colGroup
        colGroup.FillWeight = 90F
        colGroup.HeaderText = "Group"
        colGroup.Name = "colGroup"
        colGroup.ReadOnly = True
        ' colLine
        colLine.FillWeight = 55F
        colLine.HeaderText = "Line"
        colLine.Name = "colLine"
        colLine.ReadOnly = True
        ' colField
        colField.FillWeight = 120F
        colField.HeaderText = "Field"
        colField.Name = "colField"
        colField.ReadOnly = True
        ' colMessage
        colMessage.FillWeight = 250F
        colMessage.HeaderText = "Message"
        colMessage.Name = "colMessage"
        colMessage.ReadOnly = True
        ' colValue
        colValue.FillWeight = 120F
        colValue.HeaderText = "Value"
        colValue.Name = "colValue"
        colValue.ReadOnly = True
        ' colFile
        colFile.FillWeight = 200F
        colFile.HeaderText = "File"
        colFile.Name = "colFile"
        colFile.ReadOnly = True
        ' status
        status.Items.AddRange(New ToolStripItem() {lblStatus, lblDeveloper, spacer, progress})
        status.Location = New Point(0, 568)
        status.Name = "status"
        status.Padding = New Padding(12, 0, 12, 0)
        status.Size = New Size(1057, 22)
        status.SizingGrip = False
        status.TabIndex = 2
        ' lblStatus
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New Size(39, 17)
        lblStatus.Text = "Ready"
        ' lblDeveloper
        lblDeveloper.IsLink = True
        lblDeveloper.Name = "lblDeveloper"
        lblDeveloper.Size = New Size(261, 17)
        lblDeveloper.Text = "Developer: Ixritra" & vbTab & "Technical Support, Singapore"
        lblDeveloper.ToolTipText = "Contact developer / feedback"
        ' spacer
        spacer.Name = "spacer"
        spacer.Size = New Size(733, 17)
        spacer.Spring = True
        spacer.Text = " "
        ' progress
        progress.Name = "progress"
        progress.Size = New Size(180, 16)
        progress.Visible = False
        ' FormMain
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1057, 590)
        Controls.Add(pnlBody)
        Controls.Add(status)
        Controls.Add(pnlTop)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MinimumSize = New Size(774, 525)
        Name = "FormMain"
        StartPosition = FormStartPosition.CenterScreen
        Text = "AGS Rules Checker (By Ixritra Technical Support, Singapore)"
        pnlTop.ResumeLayout(False)
        exportMenu.ResumeLayout(False)
        pnlBody.ResumeLayout(False)
        split.Panel1.ResumeLayout(False)
        split.Panel2.ResumeLayout(False)
        CType(split, ComponentModel.ISupportInitialize).EndInit()
        split.ResumeLayout(False)
        CType(grid, ComponentModel.ISupportInitialize).EndInit()
        status.ResumeLayout(False)
        status.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents pnlTop As Panel
    Friend WithEvents btnReport As Button
    Friend WithEvents btnOpenFolder As Button
    Friend WithEvents btnExport As Button
    Friend WithEvents btnRun As Button
    Friend WithEvents btnClear As Button
    Friend WithEvents btnAdd As Button
    Friend WithEvents btnAbout As Button
    Friend WithEvents lblFormat As Label
    Friend WithEvents cboFormat As ComboBox
    Friend WithEvents cboExportLevel As ComboBox
    Friend WithEvents exportMenu As ContextMenuStrip
    Friend WithEvents mnuError As ToolStripMenuItem
    Friend WithEvents mnuWarning As ToolStripMenuItem
    Friend WithEvents mnuInfo As ToolStripMenuItem
    Friend WithEvents pnlBody As Panel
    Friend WithEvents split As SplitContainer
    Friend WithEvents lstFiles As ListBox
    Friend WithEvents grid As DataGridView
    Friend WithEvents status As StatusStrip
    Friend WithEvents lblStatus As ToolStripStatusLabel
    Friend WithEvents lblDeveloper As ToolStripStatusLabel
    Friend WithEvents spacer As ToolStripStatusLabel
    Friend WithEvents progress As ToolStripProgressBar
    Friend WithEvents colFormat As DataGridViewTextBoxColumn
    Friend WithEvents colSeverity As DataGridViewTextBoxColumn
    Friend WithEvents colRule As DataGridViewTextBoxColumn
    Friend WithEvents colGroup As DataGridViewTextBoxColumn
    Friend WithEvents colLine As DataGridViewTextBoxColumn
    Friend WithEvents colField As DataGridViewTextBoxColumn
    Friend WithEvents colMessage As DataGridViewTextBoxColumn
    Friend WithEvents colValue As DataGridViewTextBoxColumn
    Friend WithEvents colFile As DataGridViewTextBoxColumn
    Friend WithEvents ToolTip1 As ToolTip

End Class
