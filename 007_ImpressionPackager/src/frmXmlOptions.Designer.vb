<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmXmlOptions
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
        Me.gbxOptimization = New System.Windows.Forms.GroupBox()
        Me.lblOptDescription = New System.Windows.Forms.Label()
        Me.lstOptimizeFlags = New System.Windows.Forms.CheckedListBox()
        Me.gbxOutput = New System.Windows.Forms.GroupBox()
        Me.lblXmlDescription = New System.Windows.Forms.Label()
        Me.lstOutputFlags = New System.Windows.Forms.CheckedListBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.gbxOptimization.SuspendLayout()
        Me.gbxOutput.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbxOptimization
        '
        Me.gbxOptimization.Controls.Add(Me.lblOptDescription)
        Me.gbxOptimization.Controls.Add(Me.lstOptimizeFlags)
        Me.gbxOptimization.Location = New System.Drawing.Point(14, 14)
        Me.gbxOptimization.Name = "gbxOptimization"
        Me.gbxOptimization.Size = New System.Drawing.Size(317, 212)
        Me.gbxOptimization.TabIndex = 0
        Me.gbxOptimization.TabStop = False
        Me.gbxOptimization.Text = "optimization:"
        '
        'lblOptDescription
        '
        Me.lblOptDescription.Location = New System.Drawing.Point(13, 134)
        Me.lblOptDescription.Name = "lblOptDescription"
        Me.lblOptDescription.Size = New System.Drawing.Size(290, 68)
        Me.lblOptDescription.TabIndex = 2
        Me.lblOptDescription.Text = "(select an option to see a detailed description)"
        '
        'lstOptimizeFlags
        '
        Me.lstOptimizeFlags.FormattingEnabled = True
        Me.lstOptimizeFlags.Location = New System.Drawing.Point(13, 22)
        Me.lstOptimizeFlags.Name = "lstOptimizeFlags"
        Me.lstOptimizeFlags.Size = New System.Drawing.Size(290, 94)
        Me.lstOptimizeFlags.TabIndex = 1
        '
        'gbxOutput
        '
        Me.gbxOutput.Controls.Add(Me.lblXmlDescription)
        Me.gbxOutput.Controls.Add(Me.lstOutputFlags)
        Me.gbxOutput.Location = New System.Drawing.Point(14, 233)
        Me.gbxOutput.Name = "gbxOutput"
        Me.gbxOutput.Size = New System.Drawing.Size(317, 175)
        Me.gbxOutput.TabIndex = 1
        Me.gbxOutput.TabStop = False
        Me.gbxOutput.Text = "xml output:"
        '
        'lblXmlDescription
        '
        Me.lblXmlDescription.Location = New System.Drawing.Point(13, 116)
        Me.lblXmlDescription.Name = "lblXmlDescription"
        Me.lblXmlDescription.Size = New System.Drawing.Size(290, 51)
        Me.lblXmlDescription.TabIndex = 3
        Me.lblXmlDescription.Text = "(select an option to see a detailed description)"
        '
        'lstOutputFlags
        '
        Me.lstOutputFlags.FormattingEnabled = True
        Me.lstOutputFlags.Location = New System.Drawing.Point(13, 22)
        Me.lstOutputFlags.Name = "lstOutputFlags"
        Me.lstOutputFlags.Size = New System.Drawing.Size(290, 76)
        Me.lstOutputFlags.TabIndex = 2
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(175, 417)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(256, 417)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmXmlOptions
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(343, 452)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.gbxOutput)
        Me.Controls.Add(Me.gbxOptimization)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmXmlOptions"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "lesson xml output options"
        Me.gbxOptimization.ResumeLayout(False)
        Me.gbxOutput.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gbxOptimization As System.Windows.Forms.GroupBox
    Friend WithEvents lstOptimizeFlags As System.Windows.Forms.CheckedListBox
    Friend WithEvents gbxOutput As System.Windows.Forms.GroupBox
    Friend WithEvents lstOutputFlags As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblOptDescription As System.Windows.Forms.Label
    Friend WithEvents lblXmlDescription As System.Windows.Forms.Label
End Class
