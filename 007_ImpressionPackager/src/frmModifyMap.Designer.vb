<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmModifyMap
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmModifyMap))
        Me.btnMoveUp = New System.Windows.Forms.Button()
        Me.buttonIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.btnMoveDown = New System.Windows.Forms.Button()
        Me.btnIndent = New System.Windows.Forms.Button()
        Me.btnOutdent = New System.Windows.Forms.Button()
        Me.buttonTooltips = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblCourseTitle = New System.Windows.Forms.Label()
        Me.txtCourseTitle = New ImpressionPackager.TextBoxEx()
        Me.txtCourseIdentifier = New ImpressionPackager.TextBoxEx()
        Me.lblCourseIdentifier = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cme = New Impression.Editors.MapEditors.CourseMapEditor()
        Me.SuspendLayout()
        '
        'btnMoveUp
        '
        Me.btnMoveUp.Enabled = False
        Me.btnMoveUp.ImageIndex = 0
        Me.btnMoveUp.ImageList = Me.buttonIcons
        Me.btnMoveUp.Location = New System.Drawing.Point(11, 146)
        Me.btnMoveUp.Name = "btnMoveUp"
        Me.btnMoveUp.Size = New System.Drawing.Size(23, 23)
        Me.btnMoveUp.TabIndex = 5
        Me.buttonTooltips.SetToolTip(Me.btnMoveUp, "Move Node Up")
        Me.btnMoveUp.UseVisualStyleBackColor = True
        '
        'buttonIcons
        '
        Me.buttonIcons.ImageStream = CType(resources.GetObject("buttonIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.buttonIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.buttonIcons.Images.SetKeyName(0, "move_up.ico")
        Me.buttonIcons.Images.SetKeyName(1, "move_down.ico")
        Me.buttonIcons.Images.SetKeyName(2, "indent.ico")
        Me.buttonIcons.Images.SetKeyName(3, "outdent.ico")
        '
        'btnMoveDown
        '
        Me.btnMoveDown.Enabled = False
        Me.btnMoveDown.ImageIndex = 1
        Me.btnMoveDown.ImageList = Me.buttonIcons
        Me.btnMoveDown.Location = New System.Drawing.Point(40, 146)
        Me.btnMoveDown.Name = "btnMoveDown"
        Me.btnMoveDown.Size = New System.Drawing.Size(23, 23)
        Me.btnMoveDown.TabIndex = 6
        Me.buttonTooltips.SetToolTip(Me.btnMoveDown, "Move Node Down")
        Me.btnMoveDown.UseVisualStyleBackColor = True
        '
        'btnIndent
        '
        Me.btnIndent.Enabled = False
        Me.btnIndent.ImageIndex = 2
        Me.btnIndent.ImageList = Me.buttonIcons
        Me.btnIndent.Location = New System.Drawing.Point(69, 146)
        Me.btnIndent.Name = "btnIndent"
        Me.btnIndent.Size = New System.Drawing.Size(23, 23)
        Me.btnIndent.TabIndex = 7
        Me.buttonTooltips.SetToolTip(Me.btnIndent, "Indent Node")
        Me.btnIndent.UseVisualStyleBackColor = True
        '
        'btnOutdent
        '
        Me.btnOutdent.Enabled = False
        Me.btnOutdent.ImageIndex = 3
        Me.btnOutdent.ImageList = Me.buttonIcons
        Me.btnOutdent.Location = New System.Drawing.Point(98, 146)
        Me.btnOutdent.Name = "btnOutdent"
        Me.btnOutdent.Size = New System.Drawing.Size(23, 23)
        Me.btnOutdent.TabIndex = 8
        Me.buttonTooltips.SetToolTip(Me.btnOutdent, "Outdent Node")
        Me.btnOutdent.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(246, 456)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 10
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(327, 456)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblCourseTitle
        '
        Me.lblCourseTitle.AutoSize = True
        Me.lblCourseTitle.Location = New System.Drawing.Point(9, 16)
        Me.lblCourseTitle.Name = "lblCourseTitle"
        Me.lblCourseTitle.Size = New System.Drawing.Size(73, 15)
        Me.lblCourseTitle.TabIndex = 0
        Me.lblCourseTitle.Text = "Course Title:"
        '
        'txtCourseTitle
        '
        Me.txtCourseTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCourseTitle.Location = New System.Drawing.Point(12, 34)
        Me.txtCourseTitle.Name = "txtCourseTitle"
        Me.txtCourseTitle.Size = New System.Drawing.Size(390, 23)
        Me.txtCourseTitle.TabIndex = 1
        '
        'txtCourseIdentifier
        '
        Me.txtCourseIdentifier.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCourseIdentifier.Location = New System.Drawing.Point(12, 84)
        Me.txtCourseIdentifier.Name = "txtCourseIdentifier"
        Me.txtCourseIdentifier.Size = New System.Drawing.Size(390, 23)
        Me.txtCourseIdentifier.TabIndex = 3
        '
        'lblCourseIdentifier
        '
        Me.lblCourseIdentifier.AutoSize = True
        Me.lblCourseIdentifier.Location = New System.Drawing.Point(9, 66)
        Me.lblCourseIdentifier.Name = "lblCourseIdentifier"
        Me.lblCourseIdentifier.Size = New System.Drawing.Size(97, 15)
        Me.lblCourseIdentifier.TabIndex = 2
        Me.lblCourseIdentifier.Text = "Course Identifier:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 128)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(74, 15)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Course Map:"
        '
        'cme
        '
        Me.cme.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cme.Checkboxes = False
        Me.cme.ExtendedCheckArea = True
        Me.cme.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cme.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cme.LabelStyle = Impression.Editors.MapEditors.LabelStyles.Title
        Me.cme.Location = New System.Drawing.Point(9, 172)
        Me.cme.Margin = New System.Windows.Forms.Padding(0)
        Me.cme.Name = "cme"
        Me.cme.ReadOnly = False
        Me.cme.SelectedItem = ""
        Me.cme.Size = New System.Drawing.Size(393, 268)
        Me.cme.TabIndex = 9
        '
        'frmModifyMap
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(414, 491)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtCourseIdentifier)
        Me.Controls.Add(Me.lblCourseIdentifier)
        Me.Controls.Add(Me.txtCourseTitle)
        Me.Controls.Add(Me.lblCourseTitle)
        Me.Controls.Add(Me.cme)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnOutdent)
        Me.Controls.Add(Me.btnIndent)
        Me.Controls.Add(Me.btnMoveDown)
        Me.Controls.Add(Me.btnMoveUp)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(405, 415)
        Me.Name = "frmModifyMap"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Modify course map"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnMoveUp As Button
    Friend WithEvents btnMoveDown As Button
    Friend WithEvents btnIndent As Button
    Friend WithEvents btnOutdent As Button
    Friend WithEvents buttonIcons As ImageList
    Friend WithEvents buttonTooltips As ToolTip
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblCourseTitle As Label
    Friend WithEvents txtCourseTitle As TextBoxEx
    Friend WithEvents txtCourseIdentifier As TextBoxEx
    Friend WithEvents lblCourseIdentifier As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents cme As Impression.Editors.MapEditors.CourseMapEditor
End Class
