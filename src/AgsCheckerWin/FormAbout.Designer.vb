<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormAbout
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
        lblTitle = New Label()
        lblVersion = New Label()
        lblCopyright = New Label()
        lnkEmail = New LinkLabel()
        txtDisclaimer = New TextBox()
        btnOK = New Button()
        SuspendLayout()
        ' 
        ' lblTitle
        ' 
        lblTitle.AutoSize = True
        lblTitle.Font = New Font("Segoe UI", 9.75F, FontStyle.Bold)
        lblTitle.Location = New Point(16, 16)
        lblTitle.Name = "lblTitle"
        lblTitle.Size = New Size(254, 17)
        lblTitle.TabIndex = 0
        lblTitle.Text = "AGS Rules Checker (AgsCheckerWin)"
        ' 
        ' lblVersion
        ' 
        lblVersion.AutoSize = True
        lblVersion.Location = New Point(16, 44)
        lblVersion.Name = "lblVersion"
        lblVersion.Size = New Size(48, 13)
        lblVersion.TabIndex = 1
        lblVersion.Text = "Version: "
        ' 
        ' lblCopyright
        ' 
        lblCopyright.AutoSize = True
        lblCopyright.Location = New Point(16, 66)
        lblCopyright.Name = "lblCopyright"
        lblCopyright.Size = New Size(200, 13)
        lblCopyright.TabIndex = 2
        lblCopyright.Text = "© Ixritra Technical Support, Singapore"
        ' 
        ' lnkEmail
        ' 
        lnkEmail.AutoSize = True
        lnkEmail.Location = New Point(16, 88)
        lnkEmail.Name = "lnkEmail"
        lnkEmail.Size = New Size(178, 13)
        lnkEmail.TabIndex = 3
        lnkEmail.TabStop = True
        lnkEmail.Text = "Feedback: feedback@rules-checker.example"
        ' 
        ' txtDisclaimer
        ' 
        txtDisclaimer.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtDisclaimer.Location = New Point(16, 120)
        txtDisclaimer.Multiline = True
        txtDisclaimer.Name = "txtDisclaimer"
        txtDisclaimer.ReadOnly = True
        txtDisclaimer.ScrollBars = ScrollBars.Vertical
        txtDisclaimer.Size = New Size(648, 346)
        txtDisclaimer.TabIndex = 4
        ' 
        ' btnOK
        ' 
        btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnOK.Location = New Point(574, 486)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(90, 28)
        btnOK.TabIndex = 5
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' FormAbout
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(680, 520)
        Controls.Add(btnOK)
        Controls.Add(txtDisclaimer)
        Controls.Add(lnkEmail)
        Controls.Add(lblCopyright)
        Controls.Add(lblVersion)
        Controls.Add(lblTitle)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "FormAbout"
        StartPosition = FormStartPosition.CenterParent
        Text = "About AGS Rules Checker"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblTitle As Label
    Friend WithEvents lblVersion As Label
    Friend WithEvents lblCopyright As Label
    Friend WithEvents lnkEmail As LinkLabel
    Friend WithEvents txtDisclaimer As TextBox
    Friend WithEvents btnOK As Button
End Class
