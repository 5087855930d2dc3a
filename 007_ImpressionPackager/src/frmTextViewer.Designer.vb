Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTextViewer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <DebuggerNonUserCode()> _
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
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTextViewer))
        Me.txtMain = New ImpressionPackager.TextBoxEx()
        Me.sb = New System.Windows.Forms.StatusStrip()
        Me.sbarMessage = New System.Windows.Forms.ToolStripStatusLabel()
        Me.sbarInfo = New System.Windows.Forms.ToolStripStatusLabel()
        Me.sb.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtMain
        '
        Me.txtMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMain.BackColor = System.Drawing.SystemColors.Window
        Me.txtMain.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMain.Font = New System.Drawing.Font("Lucida Console", 10.0!)
        Me.txtMain.Location = New System.Drawing.Point(45, 29)
        Me.txtMain.MaxLength = 0
        Me.txtMain.Multiline = True
        Me.txtMain.Name = "txtMain"
        Me.txtMain.ReadOnly = True
        Me.txtMain.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtMain.Size = New System.Drawing.Size(498, 242)
        Me.txtMain.TabIndex = 2
        Me.txtMain.Text = "This is a bunch of text." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "And here is some more." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.txtMain.WordWrap = False
        '
        'sb
        '
        Me.sb.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sbarMessage, Me.sbarInfo})
        Me.sb.Location = New System.Drawing.Point(0, 325)
        Me.sb.Name = "sb"
        Me.sb.Padding = New System.Windows.Forms.Padding(1, 0, 16, 0)
        Me.sb.Size = New System.Drawing.Size(740, 22)
        Me.sb.TabIndex = 3
        Me.sb.Text = "StatusStrip1"
        '
        'sbarMessage
        '
        Me.sbarMessage.BackColor = System.Drawing.SystemColors.Control
        Me.sbarMessage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.sbarMessage.Name = "sbarMessage"
        Me.sbarMessage.Size = New System.Drawing.Size(675, 17)
        Me.sbarMessage.Spring = True
        Me.sbarMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'sbarInfo
        '
        Me.sbarInfo.BackColor = System.Drawing.SystemColors.Control
        Me.sbarInfo.Margin = New System.Windows.Forms.Padding(0, 3, 48, 2)
        Me.sbarInfo.Name = "sbarInfo"
        Me.sbarInfo.Size = New System.Drawing.Size(0, 17)
        Me.sbarInfo.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmTextViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(740, 347)
        Me.Controls.Add(Me.sb)
        Me.Controls.Add(Me.txtMain)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(32, 38)
        Me.Name = "frmTextViewer"
        Me.ShowInTaskbar = False
        Me.Text = "simple text viewer"
        Me.sb.ResumeLayout(False)
        Me.sb.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtMain As ImpressionPackager.TextBoxEx
    Friend WithEvents sb As System.Windows.Forms.StatusStrip
    Friend WithEvents sbarMessage As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents sbarInfo As System.Windows.Forms.ToolStripStatusLabel
End Class
