Partial Class DatabaseValidator
    Inherits System.Windows.Forms.UserControl

    'UserControl 1 overrides dispose to clean up the component list.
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
        Me.lblValidateHeader = New System.Windows.Forms.Label()
        Me.lblValidateDetails = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblValidateHeader
        '
        Me.lblValidateHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblValidateHeader.AutoEllipsis = True
        Me.lblValidateHeader.BackColor = System.Drawing.Color.Turquoise
        Me.lblValidateHeader.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblValidateHeader.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.lblValidateHeader.Location = New System.Drawing.Point(0, 0)
        Me.lblValidateHeader.Name = "lblValidateHeader"
        Me.lblValidateHeader.Size = New System.Drawing.Size(416, 21)
        Me.lblValidateHeader.TabIndex = 9
        '
        'lblValidateDetails
        '
        Me.lblValidateDetails.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblValidateDetails.BackColor = System.Drawing.SystemColors.Window
        Me.lblValidateDetails.Location = New System.Drawing.Point(1, 26)
        Me.lblValidateDetails.Name = "lblValidateDetails"
        Me.lblValidateDetails.Size = New System.Drawing.Size(415, 288)
        Me.lblValidateDetails.TabIndex = 8
        '
        'DatabaseValidator
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.lblValidateHeader)
        Me.Controls.Add(Me.lblValidateDetails)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Name = "DatabaseValidator"
        Me.Size = New System.Drawing.Size(419, 314)
        Me.ResumeLayout(False)

    End Sub

    Protected WithEvents lblValidateHeader As System.Windows.Forms.Label
    Protected WithEvents lblValidateDetails As System.Windows.Forms.Label

End Class
