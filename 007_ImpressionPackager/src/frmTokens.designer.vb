<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTokens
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTokens))
        Me.lvw = New System.Windows.Forms.ListView()
        Me.token = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.value = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.cboViews = New System.Windows.Forms.ComboBox()
        Me.lblSelectedItem = New System.Windows.Forms.Label()
        Me.lblView = New System.Windows.Forms.Label()
        Me.lblSelectedItemType = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lvw
        '
        Me.lvw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.lvw.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.token, Me.value})
        Me.lvw.FullRowSelect = True
        Me.lvw.Location = New System.Drawing.Point(12, 109)
        Me.lvw.Name = "lvw"
        Me.lvw.Size = New System.Drawing.Size(567, 379)
        Me.lvw.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvw.TabIndex = 0
        Me.lvw.UseCompatibleStateImageBehavior = False
        Me.lvw.View = System.Windows.Forms.View.Details
        '
        'token
        '
        Me.token.Text = "Token"
        Me.token.Width = 123
        '
        'value
        '
        Me.value.Text = "Value"
        Me.value.Width = 415
        '
        'cboViews
        '
        Me.cboViews.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboViews.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboViews.FormattingEnabled = True
        Me.cboViews.Location = New System.Drawing.Point(53, 70)
        Me.cboViews.Name = "cboViews"
        Me.cboViews.Size = New System.Drawing.Size(526, 23)
        Me.cboViews.TabIndex = 5
        '
        'lblSelectedItem
        '
        Me.lblSelectedItem.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSelectedItem.AutoEllipsis = True
        Me.lblSelectedItem.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.lblSelectedItem.Location = New System.Drawing.Point(12, 9)
        Me.lblSelectedItem.Name = "lblSelectedItem"
        Me.lblSelectedItem.Size = New System.Drawing.Size(525, 21)
        Me.lblSelectedItem.TabIndex = 1
        Me.lblSelectedItem.Text = "lblSelectedItem"
        '
        'lblView
        '
        Me.lblView.AutoSize = True
        Me.lblView.Location = New System.Drawing.Point(12, 73)
        Me.lblView.Name = "lblView"
        Me.lblView.Size = New System.Drawing.Size(35, 15)
        Me.lblView.TabIndex = 4
        Me.lblView.Text = "&View:"
        '
        'lblSelectedItemType
        '
        Me.lblSelectedItemType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSelectedItemType.AutoEllipsis = True
        Me.lblSelectedItemType.ForeColor = System.Drawing.SystemColors.WindowFrame
        Me.lblSelectedItemType.Location = New System.Drawing.Point(12, 30)
        Me.lblSelectedItemType.Name = "lblSelectedItemType"
        Me.lblSelectedItemType.Size = New System.Drawing.Size(529, 15)
        Me.lblSelectedItemType.TabIndex = 2
        Me.lblSelectedItemType.Text = "Database"
        '
        'frmTokens
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(591, 500)
        Me.Controls.Add(Me.lblSelectedItemType)
        Me.Controls.Add(Me.lblView)
        Me.Controls.Add(Me.lblSelectedItem)
        Me.Controls.Add(Me.cboViews)
        Me.Controls.Add(Me.lvw)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(240, 280)
        Me.Name = "frmTokens"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "Token List"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lvw As ListView
    Friend WithEvents token As ColumnHeader
    Friend WithEvents value As ColumnHeader
    Friend WithEvents cboViews As ComboBox
    Friend WithEvents lblSelectedItem As Label
    Friend WithEvents lblView As Label
    Friend WithEvents lblSelectedItemType As Label
End Class
