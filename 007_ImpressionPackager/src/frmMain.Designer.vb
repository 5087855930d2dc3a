<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.dbm = New ImpressionPackager.DatabaseManager()
        Me.pnlPackage = New System.Windows.Forms.Panel()
        Me.lblProfile = New System.Windows.Forms.Label()
        Me.cboProfiles = New System.Windows.Forms.ComboBox()
        Me.lnkProfiles = New ImpressionPackager.LinkLabelEx()
        Me.lblLessons = New System.Windows.Forms.Label()
        Me.cme = New Impression.Editors.MapEditors.CourseMapEditor()
        Me.lnkModifyMap = New ImpressionPackager.LinkLabelEx()
        Me.lnkTokens = New ImpressionPackager.LinkLabelEx()
        Me.btnPackage = New System.Windows.Forms.Button()
        Me.pnlPackage.SuspendLayout()
        Me.SuspendLayout()
        '
        'dbm
        '
        Me.dbm.Dock = System.Windows.Forms.DockStyle.Top
        Me.dbm.Name = "dbm"
        Me.dbm.Size = New System.Drawing.Size(700, 124)
        Me.dbm.TabIndex = 0
        '
        'pnlPackage
        '
        Me.pnlPackage.Controls.Add(Me.lblProfile)
        Me.pnlPackage.Controls.Add(Me.cboProfiles)
        Me.pnlPackage.Controls.Add(Me.lnkProfiles)
        Me.pnlPackage.Controls.Add(Me.lblLessons)
        Me.pnlPackage.Controls.Add(Me.cme)
        Me.pnlPackage.Controls.Add(Me.lnkModifyMap)
        Me.pnlPackage.Controls.Add(Me.lnkTokens)
        Me.pnlPackage.Controls.Add(Me.btnPackage)
        Me.pnlPackage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPackage.Location = New System.Drawing.Point(0, 124)
        Me.pnlPackage.Name = "pnlPackage"
        Me.pnlPackage.Size = New System.Drawing.Size(700, 456)
        Me.pnlPackage.TabIndex = 1
        '
        'lblProfile
        '
        Me.lblProfile.AutoSize = True
        Me.lblProfile.Location = New System.Drawing.Point(12, 8)
        Me.lblProfile.Name = "lblProfile"
        Me.lblProfile.Text = "Packaging profile:"
        '
        'cboProfiles
        '
        Me.cboProfiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboProfiles.Location = New System.Drawing.Point(12, 28)
        Me.cboProfiles.Name = "cboProfiles"
        Me.cboProfiles.Size = New System.Drawing.Size(340, 23)
        Me.cboProfiles.TabIndex = 1
        '
        'lnkProfiles
        '
        Me.lnkProfiles.AutoSize = True
        Me.lnkProfiles.Location = New System.Drawing.Point(364, 32)
        Me.lnkProfiles.Name = "lnkProfiles"
        Me.lnkProfiles.TabIndex = 2
        Me.lnkProfiles.Text = "Edit profiles..."
        '
        'lblLessons
        '
        Me.lblLessons.AutoSize = True
        Me.lblLessons.Location = New System.Drawing.Point(12, 62)
        Me.lblLessons.Name = "lblLessons"
        Me.lblLessons.Text = "Lessons to package:"
        '
        'cme
        '
        Me.cme.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cme.Checkboxes = True
        Me.cme.ExtendedCheckArea = True
        Me.cme.LabelStyle = Impression.Editors.MapEditors.LabelStyles.Title
        Me.cme.Location = New System.Drawing.Point(12, 82)
        Me.cme.Name = "cme"
        Me.cme.ReadOnly = True
        Me.cme.Size = New System.Drawing.Size(676, 330)
        Me.cme.TabIndex = 3
        '
        'lnkModifyMap
        '
        Me.lnkModifyMap.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkModifyMap.AutoSize = True
        Me.lnkModifyMap.Location = New System.Drawing.Point(12, 424)
        Me.lnkModifyMap.Name = "lnkModifyMap"
        Me.lnkModifyMap.TabIndex = 4
        Me.lnkModifyMap.Text = "Modify course map..."
        '
        'lnkTokens
        '
        Me.lnkTokens.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkTokens.AutoSize = True
        Me.lnkTokens.Location = New System.Drawing.Point(160, 424)
        Me.lnkTokens.Name = "lnkTokens"
        Me.lnkTokens.TabIndex = 5
        Me.lnkTokens.Text = "Show tokens..."
        '
        'btnPackage
        '
        Me.btnPackage.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPackage.Location = New System.Drawing.Point(588, 420)
        Me.btnPackage.Name = "btnPackage"
        Me.btnPackage.Size = New System.Drawing.Size(100, 25)
        Me.btnPackage.TabIndex = 6
        Me.btnPackage.Text = "Package"
        Me.btnPackage.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(700, 580)
        Me.Controls.Add(Me.pnlPackage)
        Me.Controls.Add(Me.dbm)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MinimumSize = New System.Drawing.Size(560, 480)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Packager"
        Me.pnlPackage.ResumeLayout(False)
        Me.pnlPackage.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dbm As DatabaseManager
    Friend WithEvents pnlPackage As Panel
    Friend WithEvents lblProfile As Label
    Friend WithEvents cboProfiles As ComboBox
    Friend WithEvents lnkProfiles As LinkLabelEx
    Friend WithEvents lblLessons As Label
    Friend WithEvents cme As Impression.Editors.MapEditors.CourseMapEditor
    Friend WithEvents lnkModifyMap As LinkLabelEx
    Friend WithEvents lnkTokens As LinkLabelEx
    Friend WithEvents btnPackage As Button
End Class
