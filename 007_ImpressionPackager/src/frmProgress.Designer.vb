<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgress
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgress))
        Me.lvw = New System.Windows.Forms.ListView()
        Me.title = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.status = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.results = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.btnClose = New System.Windows.Forms.Button()
        Me.lblZipProgress = New System.Windows.Forms.Label()
        Me.pbZipProgress = New System.Windows.Forms.ProgressBar()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblLessons = New System.Windows.Forms.Label()
        Me.lnkUnifiedLog = New ImpressionPackager.LinkLabelEx()
        Me.ss = New System.Windows.Forms.StatusStrip()
        Me.SuspendLayout()
        '
        'lvw
        '
        Me.lvw.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.lvw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.lvw.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.title, Me.status, Me.results})
        Me.lvw.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.lvw.GridLines = True
        Me.lvw.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvw.LabelWrap = False
        Me.lvw.Location = New System.Drawing.Point(12, 134)
        Me.lvw.MultiSelect = False
        Me.lvw.Name = "lvw"
        Me.lvw.ShowGroups = False
        Me.lvw.Size = New System.Drawing.Size(705, 190)
        Me.lvw.StateImageList = Me.ImageList
        Me.lvw.TabIndex = 6
        Me.lvw.UseCompatibleStateImageBehavior = False
        Me.lvw.View = System.Windows.Forms.View.Details
        '
        'title
        '
        Me.title.Text = "Lesson"
        Me.title.Width = 343
        '
        'status
        '
        Me.status.Text = "Status"
        Me.status.Width = 120
        '
        'results
        '
        Me.results.Text = "Results"
        Me.results.Width = 120
        '
        'ImageList
        '
        Me.ImageList.ImageStream = CType(resources.GetObject("ImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList.Images.SetKeyName(0, "info")
        Me.ImageList.Images.SetKeyName(1, "working")
        Me.ImageList.Images.SetKeyName(2, "success")
        Me.ImageList.Images.SetKeyName(3, "warning")
        Me.ImageList.Images.SetKeyName(4, "error")
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(640, 10)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(77, 23)
        Me.btnClose.TabIndex = 7
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'lblZipProgress
        '
        Me.lblZipProgress.AutoSize = True
        Me.lblZipProgress.Location = New System.Drawing.Point(12, 91)
        Me.lblZipProgress.Name = "lblZipProgress"
        Me.lblZipProgress.Size = New System.Drawing.Size(75, 15)
        Me.lblZipProgress.TabIndex = 2
        Me.lblZipProgress.Text = "ZIP progress:"
        '
        'pbZipProgress
        '
        Me.pbZipProgress.Location = New System.Drawing.Point(93, 92)
        Me.pbZipProgress.Name = "pbZipProgress"
        Me.pbZipProgress.Size = New System.Drawing.Size(245, 14)
        Me.pbZipProgress.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbZipProgress.TabIndex = 3
        Me.pbZipProgress.Visible = False
        '
        'lblHeader
        '
        Me.lblHeader.AutoSize = True
        Me.lblHeader.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.lblHeader.Location = New System.Drawing.Point(11, 9)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(146, 21)
        Me.lblHeader.TabIndex = 0
        Me.lblHeader.Text = "Packaging Progress"
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.AutoEllipsis = True
        Me.lblStatus.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblStatus.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblStatus.Location = New System.Drawing.Point(12, 39)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(705, 15)
        Me.lblStatus.TabIndex = 1
        Me.lblStatus.Text = "lblStatus"
        '
        'lblLessons
        '
        Me.lblLessons.AutoSize = True
        Me.lblLessons.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblLessons.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblLessons.Location = New System.Drawing.Point(12, 116)
        Me.lblLessons.Name = "lblLessons"
        Me.lblLessons.Size = New System.Drawing.Size(51, 15)
        Me.lblLessons.TabIndex = 5
        Me.lblLessons.Text = "Lessons:"
        '
        'lnkUnifiedLog
        '
        Me.lnkUnifiedLog.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkUnifiedLog.AutoSize = True
        Me.lnkUnifiedLog.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkUnifiedLog.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkUnifiedLog.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkUnifiedLog.Location = New System.Drawing.Point(12, 58)
        Me.lnkUnifiedLog.Name = "lnkUnifiedLog"
        Me.lnkUnifiedLog.Size = New System.Drawing.Size(141, 15)
        Me.lnkUnifiedLog.TabIndex = 4
        Me.lnkUnifiedLog.TabStop = True
        Me.lnkUnifiedLog.Text = "Complete package report"
        '
        'ss
        '
        Me.ss.BackColor = System.Drawing.SystemColors.Window
        Me.ss.Location = New System.Drawing.Point(0, 314)
        Me.ss.Name = "ss"
        Me.ss.Size = New System.Drawing.Size(729, 22)
        Me.ss.TabIndex = 8
        Me.ss.Text = "StatusStrip1"
        '
        'frmProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(729, 336)
        Me.Controls.Add(Me.lnkUnifiedLog)
        Me.Controls.Add(Me.lblLessons)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblHeader)
        Me.Controls.Add(Me.pbZipProgress)
        Me.Controls.Add(Me.lblZipProgress)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.lvw)
        Me.Controls.Add(Me.ss)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(745, 315)
        Me.Name = "frmProgress"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Packaging Progress"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lvw As ListView

    Friend WithEvents btnClose As Button
    Friend WithEvents ImageList As ImageList
    Friend WithEvents title As ColumnHeader
    Friend WithEvents status As ColumnHeader
    Friend WithEvents results As ColumnHeader
    Friend WithEvents lblZipProgress As Label
    Friend WithEvents pbZipProgress As ProgressBar
    Friend WithEvents lblHeader As Label
    Friend WithEvents lblStatus As Label
    Friend WithEvents lblLessons As Label
    Friend WithEvents lnkUnifiedLog As LinkLabelEx
    Friend WithEvents ss As StatusStrip
End Class
