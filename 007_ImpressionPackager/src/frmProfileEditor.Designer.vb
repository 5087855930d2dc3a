<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProfileEditor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProfileEditor))
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnSaveChanges = New System.Windows.Forms.Button()
        Me.pnlProfileListSeparator = New System.Windows.Forms.Panel()
        Me.pnlProfileList = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlProfileListFields = New System.Windows.Forms.Panel()
        Me.lblAdditionalActions = New System.Windows.Forms.Label()
        Me.lblProfileList = New System.Windows.Forms.Label()
        Me.lstProfiles = New System.Windows.Forms.ListBox()
        Me.lblPackagingProfiles = New System.Windows.Forms.Label()
        Me.pnlProfileListSaveClose = New System.Windows.Forms.Panel()
        Me.btnCreateCopyRenameProfileCancel = New System.Windows.Forms.Button()
        Me.btnCreateCopyRenameProfileSave = New System.Windows.Forms.Button()
        Me.pnlCreateCopyRenameSeparator = New System.Windows.Forms.Panel()
        Me.pnlCreateCopyRename = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlCreateCopyRenameSaveClose = New System.Windows.Forms.Panel()
        Me.pnlCreateCopyRenameFields = New System.Windows.Forms.Panel()
        Me.lblCreateCopyRenameProfileError = New System.Windows.Forms.Label()
        Me.lblCreateCopyRenameProfileName = New System.Windows.Forms.Label()
        Me.lblCreateCopyRenameHeader = New System.Windows.Forms.Label()
        Me.cdlOpen = New System.Windows.Forms.OpenFileDialog()
        Me.fbd = New System.Windows.Forms.FolderBrowserDialog()
        Me.cdlSave = New System.Windows.Forms.SaveFileDialog()
        Me.pnlEditProfile = New System.Windows.Forms.TableLayoutPanel()
        Me.splitContainerEditProfile = New System.Windows.Forms.SplitContainer()
        Me.pnlEditProfileFields = New System.Windows.Forms.Panel()
        Me.lblMediaSourcePath = New System.Windows.Forms.Label()
        Me.chkIsUnifiedManifest = New System.Windows.Forms.CheckBox()
        Me.lblAdditionalFiles = New System.Windows.Forms.Label()
        Me.lblAdditionalFilesSource = New System.Windows.Forms.Label()
        Me.lblManifestFilename = New System.Windows.Forms.Label()
        Me.lblLessonFilename = New System.Windows.Forms.Label()
        Me.chkDontPackageMedia = New System.Windows.Forms.CheckBox()
        Me.lblZipFilename = New System.Windows.Forms.Label()
        Me.lblOtherFiles = New System.Windows.Forms.Label()
        Me.lblMedia = New System.Windows.Forms.Label()
        Me.lblData = New System.Windows.Forms.Label()
        Me.lblRootPath = New System.Windows.Forms.Label()
        Me.lblOtherFilesSource = New System.Windows.Forms.Label()
        Me.pnlEditProfileTemplate = New System.Windows.Forms.Panel()
        Me.lblManifestTemplate = New System.Windows.Forms.Label()
        Me.pnlEditHeader = New System.Windows.Forms.Panel()
        Me.lblOutputFlags = New System.Windows.Forms.Label()
        Me.lblOptimizeFlags = New System.Windows.Forms.Label()
        Me.lblProfileName = New System.Windows.Forms.Label()
        Me.lblEditProfileHeader = New System.Windows.Forms.Label()
        Me.pnlEditProfileApplyCancel = New System.Windows.Forms.Panel()
        Me.btnEditProfileReturn = New System.Windows.Forms.Button()
        Me.btnEditProfileApply = New System.Windows.Forms.Button()
        Me.pnlEditProfileSeparator = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lnkViewProfileXML = New ImpressionPackager.LinkLabelEx()
        Me.lnkDeleteProfile = New ImpressionPackager.LinkLabelEx()
        Me.lnkExportProfile = New ImpressionPackager.LinkLabelEx()
        Me.lnkCreateProfile = New ImpressionPackager.LinkLabelEx()
        Me.lnkEditProfile = New ImpressionPackager.LinkLabelEx()
        Me.lnkImportProfile = New ImpressionPackager.LinkLabelEx()
        Me.lnkCopyProfile = New ImpressionPackager.LinkLabelEx()
        Me.lnkRenameProfile = New ImpressionPackager.LinkLabelEx()
        Me.txtMediaSourcePath = New ImpressionPackager.TextBoxEx()
        Me.txtAdditionalFiles = New ImpressionPackager.TextBoxEx()
        Me.lnkBrowseAdditionalFilesSource = New ImpressionPackager.LinkLabelEx()
        Me.txtAdditionalFilesSource = New ImpressionPackager.TextBoxEx()
        Me.txtManifestFilename = New ImpressionPackager.TextBoxEx()
        Me.lnkBrowseRootPath = New ImpressionPackager.LinkLabelEx()
        Me.lnkBrowseOtherFilesSource = New ImpressionPackager.LinkLabelEx()
        Me.lnkLessonXMLOptions = New ImpressionPackager.LinkLabelEx()
        Me.txtZipFilename = New ImpressionPackager.TextBoxEx()
        Me.txtLessonFilename = New ImpressionPackager.TextBoxEx()
        Me.txtOtherFiles = New ImpressionPackager.TextBoxEx()
        Me.txtMedia = New ImpressionPackager.TextBoxEx()
        Me.txtData = New ImpressionPackager.TextBoxEx()
        Me.txtRootPath = New ImpressionPackager.TextBoxEx()
        Me.txtOtherFilesSource = New ImpressionPackager.TextBoxEx()
        Me.txtManifestTemplate = New ImpressionPackager.TextBoxEx()
        Me.txtCreateCopyRenameProfileName = New ImpressionPackager.TextBoxEx()
        Me.pnlProfileList.SuspendLayout()
        Me.pnlProfileListFields.SuspendLayout()
        Me.pnlProfileListSaveClose.SuspendLayout()
        Me.pnlCreateCopyRename.SuspendLayout()
        Me.pnlCreateCopyRenameSaveClose.SuspendLayout()
        Me.pnlCreateCopyRenameFields.SuspendLayout()
        Me.pnlEditProfile.SuspendLayout()
        CType(Me.splitContainerEditProfile, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitContainerEditProfile.Panel1.SuspendLayout()
        Me.splitContainerEditProfile.Panel2.SuspendLayout()
        Me.splitContainerEditProfile.SuspendLayout()
        Me.pnlEditProfileFields.SuspendLayout()
        Me.pnlEditProfileTemplate.SuspendLayout()
        Me.pnlEditHeader.SuspendLayout()
        Me.pnlEditProfileApplyCancel.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClose.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnClose.Location = New System.Drawing.Point(327, 0)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(76, 24)
        Me.btnClose.TabIndex = 1
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnSaveChanges
        '
        Me.btnSaveChanges.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveChanges.Enabled = False
        Me.btnSaveChanges.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveChanges.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnSaveChanges.Location = New System.Drawing.Point(219, 0)
        Me.btnSaveChanges.Name = "btnSaveChanges"
        Me.btnSaveChanges.Size = New System.Drawing.Size(102, 24)
        Me.btnSaveChanges.TabIndex = 0
        Me.btnSaveChanges.Text = "&Save Changes"
        Me.btnSaveChanges.UseVisualStyleBackColor = True
        '
        'pnlProfileListSeparator
        '
        Me.pnlProfileListSeparator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlProfileListSeparator.BackColor = System.Drawing.SystemColors.ButtonShadow
        Me.pnlProfileList.SetColumnSpan(Me.pnlProfileListSeparator, 3)
        Me.pnlProfileListSeparator.ForeColor = System.Drawing.SystemColors.ScrollBar
        Me.pnlProfileListSeparator.Location = New System.Drawing.Point(0, 441)
        Me.pnlProfileListSeparator.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlProfileListSeparator.Name = "pnlProfileListSeparator"
        Me.pnlProfileListSeparator.Size = New System.Drawing.Size(236, 1)
        Me.pnlProfileListSeparator.TabIndex = 1
        '
        'pnlProfileList
        '
        Me.pnlProfileList.AutoScroll = True
        Me.pnlProfileList.ColumnCount = 3
        Me.pnlProfileList.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.pnlProfileList.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.pnlProfileList.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.pnlProfileList.Controls.Add(Me.pnlProfileListFields, 1, 0)
        Me.pnlProfileList.Controls.Add(Me.pnlProfileListSeparator, 0, 1)
        Me.pnlProfileList.Controls.Add(Me.pnlProfileListSaveClose, 1, 2)
        Me.pnlProfileList.Location = New System.Drawing.Point(12, 12)
        Me.pnlProfileList.Name = "pnlProfileList"
        Me.pnlProfileList.RowCount = 3
        Me.pnlProfileList.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlProfileList.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.pnlProfileList.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlProfileList.Size = New System.Drawing.Size(235, 151)
        Me.pnlProfileList.TabIndex = 0
        '
        'pnlProfileListFields
        '
        Me.pnlProfileListFields.AutoScroll = True
        Me.pnlProfileListFields.Controls.Add(Me.lnkViewProfileXML)
        Me.pnlProfileListFields.Controls.Add(Me.lnkDeleteProfile)
        Me.pnlProfileListFields.Controls.Add(Me.lblAdditionalActions)
        Me.pnlProfileListFields.Controls.Add(Me.lnkExportProfile)
        Me.pnlProfileListFields.Controls.Add(Me.lnkCreateProfile)
        Me.pnlProfileListFields.Controls.Add(Me.lblProfileList)
        Me.pnlProfileListFields.Controls.Add(Me.lnkEditProfile)
        Me.pnlProfileListFields.Controls.Add(Me.lnkImportProfile)
        Me.pnlProfileListFields.Controls.Add(Me.lstProfiles)
        Me.pnlProfileListFields.Controls.Add(Me.lblPackagingProfiles)
        Me.pnlProfileListFields.Controls.Add(Me.lnkCopyProfile)
        Me.pnlProfileListFields.Controls.Add(Me.lnkRenameProfile)
        Me.pnlProfileListFields.Location = New System.Drawing.Point(-92, 0)
        Me.pnlProfileListFields.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlProfileListFields.Name = "pnlProfileListFields"
        Me.pnlProfileListFields.Size = New System.Drawing.Size(414, 441)
        Me.pnlProfileListFields.TabIndex = 0
        '
        'lblAdditionalActions
        '
        Me.lblAdditionalActions.AutoSize = True
        Me.lblAdditionalActions.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAdditionalActions.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(18, Byte), Integer))
        Me.lblAdditionalActions.Location = New System.Drawing.Point(24, 327)
        Me.lblAdditionalActions.Name = "lblAdditionalActions"
        Me.lblAdditionalActions.Size = New System.Drawing.Size(136, 21)
        Me.lblAdditionalActions.TabIndex = 1
        Me.lblAdditionalActions.Text = "Additional Actions"
        '
        'lblProfileList
        '
        Me.lblProfileList.AutoSize = True
        Me.lblProfileList.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblProfileList.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblProfileList.Location = New System.Drawing.Point(25, 67)
        Me.lblProfileList.Name = "lblProfileList"
        Me.lblProfileList.Size = New System.Drawing.Size(300, 15)
        Me.lblProfileList.TabIndex = 1
        Me.lblProfileList.Text = "The current database contains these packaging profiles:"
        '
        'lstProfiles
        '
        Me.lstProfiles.FormattingEnabled = True
        Me.lstProfiles.ItemHeight = 15
        Me.lstProfiles.Location = New System.Drawing.Point(28, 85)
        Me.lstProfiles.Name = "lstProfiles"
        Me.lstProfiles.Size = New System.Drawing.Size(378, 184)
        Me.lstProfiles.TabIndex = 2
        '
        'lblPackagingProfiles
        '
        Me.lblPackagingProfiles.AutoSize = True
        Me.lblPackagingProfiles.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPackagingProfiles.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.lblPackagingProfiles.Location = New System.Drawing.Point(24, 24)
        Me.lblPackagingProfiles.Name = "lblPackagingProfiles"
        Me.lblPackagingProfiles.Size = New System.Drawing.Size(136, 21)
        Me.lblPackagingProfiles.TabIndex = 0
        Me.lblPackagingProfiles.Text = "Packaging Profiles"
        '
        'pnlProfileListSaveClose
        '
        Me.pnlProfileListSaveClose.Controls.Add(Me.btnClose)
        Me.pnlProfileListSaveClose.Controls.Add(Me.btnSaveChanges)
        Me.pnlProfileListSaveClose.Location = New System.Drawing.Point(-89, 454)
        Me.pnlProfileListSaveClose.Name = "pnlProfileListSaveClose"
        Me.pnlProfileListSaveClose.Size = New System.Drawing.Size(414, 25)
        Me.pnlProfileListSaveClose.TabIndex = 2
        '
        'btnCreateCopyRenameProfileCancel
        '
        Me.btnCreateCopyRenameProfileCancel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCreateCopyRenameProfileCancel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnCreateCopyRenameProfileCancel.Location = New System.Drawing.Point(327, 0)
        Me.btnCreateCopyRenameProfileCancel.Name = "btnCreateCopyRenameProfileCancel"
        Me.btnCreateCopyRenameProfileCancel.Size = New System.Drawing.Size(76, 24)
        Me.btnCreateCopyRenameProfileCancel.TabIndex = 1
        Me.btnCreateCopyRenameProfileCancel.Text = "Cancel"
        Me.btnCreateCopyRenameProfileCancel.UseVisualStyleBackColor = True
        '
        'btnCreateCopyRenameProfileSave
        '
        Me.btnCreateCopyRenameProfileSave.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCreateCopyRenameProfileSave.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnCreateCopyRenameProfileSave.Location = New System.Drawing.Point(245, 0)
        Me.btnCreateCopyRenameProfileSave.Name = "btnCreateCopyRenameProfileSave"
        Me.btnCreateCopyRenameProfileSave.Size = New System.Drawing.Size(76, 24)
        Me.btnCreateCopyRenameProfileSave.TabIndex = 0
        Me.btnCreateCopyRenameProfileSave.Text = "Create"
        Me.btnCreateCopyRenameProfileSave.UseVisualStyleBackColor = True
        '
        'pnlCreateCopyRenameSeparator
        '
        Me.pnlCreateCopyRenameSeparator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlCreateCopyRenameSeparator.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.pnlCreateCopyRename.SetColumnSpan(Me.pnlCreateCopyRenameSeparator, 3)
        Me.pnlCreateCopyRenameSeparator.Location = New System.Drawing.Point(0, 147)
        Me.pnlCreateCopyRenameSeparator.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlCreateCopyRenameSeparator.Name = "pnlCreateCopyRenameSeparator"
        Me.pnlCreateCopyRenameSeparator.Size = New System.Drawing.Size(236, 1)
        Me.pnlCreateCopyRenameSeparator.TabIndex = 1
        '
        'pnlCreateCopyRename
        '
        Me.pnlCreateCopyRename.AutoScroll = True
        Me.pnlCreateCopyRename.ColumnCount = 3
        Me.pnlCreateCopyRename.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.pnlCreateCopyRename.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.pnlCreateCopyRename.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.pnlCreateCopyRename.Controls.Add(Me.pnlCreateCopyRenameSaveClose, 1, 2)
        Me.pnlCreateCopyRename.Controls.Add(Me.pnlCreateCopyRenameFields, 1, 0)
        Me.pnlCreateCopyRename.Controls.Add(Me.pnlCreateCopyRenameSeparator, 0, 1)
        Me.pnlCreateCopyRename.Location = New System.Drawing.Point(12, 187)
        Me.pnlCreateCopyRename.Name = "pnlCreateCopyRename"
        Me.pnlCreateCopyRename.RowCount = 3
        Me.pnlCreateCopyRename.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlCreateCopyRename.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.pnlCreateCopyRename.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlCreateCopyRename.Size = New System.Drawing.Size(235, 194)
        Me.pnlCreateCopyRename.TabIndex = 1
        '
        'pnlCreateCopyRenameSaveClose
        '
        Me.pnlCreateCopyRenameSaveClose.Controls.Add(Me.btnCreateCopyRenameProfileCancel)
        Me.pnlCreateCopyRenameSaveClose.Controls.Add(Me.btnCreateCopyRenameProfileSave)
        Me.pnlCreateCopyRenameSaveClose.Location = New System.Drawing.Point(-89, 160)
        Me.pnlCreateCopyRenameSaveClose.Name = "pnlCreateCopyRenameSaveClose"
        Me.pnlCreateCopyRenameSaveClose.Size = New System.Drawing.Size(414, 25)
        Me.pnlCreateCopyRenameSaveClose.TabIndex = 2
        '
        'pnlCreateCopyRenameFields
        '
        Me.pnlCreateCopyRenameFields.AutoScroll = True
        Me.pnlCreateCopyRenameFields.Controls.Add(Me.txtCreateCopyRenameProfileName)
        Me.pnlCreateCopyRenameFields.Controls.Add(Me.lblCreateCopyRenameProfileError)
        Me.pnlCreateCopyRenameFields.Controls.Add(Me.lblCreateCopyRenameProfileName)
        Me.pnlCreateCopyRenameFields.Controls.Add(Me.lblCreateCopyRenameHeader)
        Me.pnlCreateCopyRenameFields.Location = New System.Drawing.Point(-92, 0)
        Me.pnlCreateCopyRenameFields.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlCreateCopyRenameFields.Name = "pnlCreateCopyRenameFields"
        Me.pnlCreateCopyRenameFields.Size = New System.Drawing.Size(417, 147)
        Me.pnlCreateCopyRenameFields.TabIndex = 0
        '
        'lblCreateCopyRenameProfileError
        '
        Me.lblCreateCopyRenameProfileError.AutoSize = True
        Me.lblCreateCopyRenameProfileError.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblCreateCopyRenameProfileError.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblCreateCopyRenameProfileError.Location = New System.Drawing.Point(25, 111)
        Me.lblCreateCopyRenameProfileError.Name = "lblCreateCopyRenameProfileError"
        Me.lblCreateCopyRenameProfileError.Size = New System.Drawing.Size(381, 15)
        Me.lblCreateCopyRenameProfileError.TabIndex = 3
        Me.lblCreateCopyRenameProfileError.Text = "A profile with this name already exists.  Please choose a different name."
        '
        'lblCreateCopyRenameProfileName
        '
        Me.lblCreateCopyRenameProfileName.AutoSize = True
        Me.lblCreateCopyRenameProfileName.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblCreateCopyRenameProfileName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblCreateCopyRenameProfileName.Location = New System.Drawing.Point(25, 67)
        Me.lblCreateCopyRenameProfileName.Name = "lblCreateCopyRenameProfileName"
        Me.lblCreateCopyRenameProfileName.Size = New System.Drawing.Size(77, 15)
        Me.lblCreateCopyRenameProfileName.TabIndex = 1
        Me.lblCreateCopyRenameProfileName.Text = "Profile name:"
        '
        'lblCreateCopyRenameHeader
        '
        Me.lblCreateCopyRenameHeader.AutoSize = True
        Me.lblCreateCopyRenameHeader.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCreateCopyRenameHeader.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.lblCreateCopyRenameHeader.Location = New System.Drawing.Point(24, 24)
        Me.lblCreateCopyRenameHeader.Name = "lblCreateCopyRenameHeader"
        Me.lblCreateCopyRenameHeader.Size = New System.Drawing.Size(149, 21)
        Me.lblCreateCopyRenameHeader.TabIndex = 0
        Me.lblCreateCopyRenameHeader.Text = "Create a new profile"
        '
        'cdlOpen
        '
        Me.cdlOpen.DefaultExt = "packageProfile"
        Me.cdlOpen.Filter = "Package Profiles (*.packageProfile)|*.packageProfile|All Files|*.*"
        Me.cdlOpen.Title = "Import Package Profile"
        '
        'fbd
        '
        Me.fbd.Description = "[fbd]"
        '
        'cdlSave
        '
        Me.cdlSave.DefaultExt = "packageProfile"
        Me.cdlSave.Filter = "Package Profiles (*.packageProfile)|*.packageProfile|All Files|*.*"
        '
        'pnlEditProfile
        '
        Me.pnlEditProfile.ColumnCount = 1
        Me.pnlEditProfile.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pnlEditProfile.Controls.Add(Me.splitContainerEditProfile, 0, 1)
        Me.pnlEditProfile.Controls.Add(Me.pnlEditHeader, 0, 0)
        Me.pnlEditProfile.Controls.Add(Me.pnlEditProfileApplyCancel, 0, 3)
        Me.pnlEditProfile.Controls.Add(Me.pnlEditProfileSeparator, 0, 2)
        Me.pnlEditProfile.Location = New System.Drawing.Point(301, 15)
        Me.pnlEditProfile.Name = "pnlEditProfile"
        Me.pnlEditProfile.RowCount = 4
        Me.pnlEditProfile.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlEditProfile.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pnlEditProfile.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.pnlEditProfile.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlEditProfile.Size = New System.Drawing.Size(644, 794)
        Me.pnlEditProfile.TabIndex = 9
        '
        'splitContainerEditProfile
        '
        Me.splitContainerEditProfile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitContainerEditProfile.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splitContainerEditProfile.Location = New System.Drawing.Point(3, 88)
        Me.splitContainerEditProfile.Name = "splitContainerEditProfile"
        '
        'splitContainerEditProfile.Panel1
        '
        Me.splitContainerEditProfile.Panel1.Controls.Add(Me.pnlEditProfileFields)
        Me.splitContainerEditProfile.Panel1MinSize = 270
        '
        'splitContainerEditProfile.Panel2
        '
        Me.splitContainerEditProfile.Panel2.Controls.Add(Me.pnlEditProfileTemplate)
        Me.splitContainerEditProfile.Panel2MinSize = 132
        Me.splitContainerEditProfile.Size = New System.Drawing.Size(638, 648)
        Me.splitContainerEditProfile.SplitterDistance = 286
        Me.splitContainerEditProfile.SplitterWidth = 6
        Me.splitContainerEditProfile.TabIndex = 9
        Me.splitContainerEditProfile.TabStop = False
        '
        'pnlEditProfileFields
        '
        Me.pnlEditProfileFields.AutoScroll = True
        Me.pnlEditProfileFields.AutoScrollMinSize = New System.Drawing.Size(0, 372)
        Me.pnlEditProfileFields.Controls.Add(Me.txtMediaSourcePath)
        Me.pnlEditProfileFields.Controls.Add(Me.lblMediaSourcePath)
        Me.pnlEditProfileFields.Controls.Add(Me.chkIsUnifiedManifest)
        Me.pnlEditProfileFields.Controls.Add(Me.txtAdditionalFiles)
        Me.pnlEditProfileFields.Controls.Add(Me.lblAdditionalFiles)
        Me.pnlEditProfileFields.Controls.Add(Me.lnkBrowseAdditionalFilesSource)
        Me.pnlEditProfileFields.Controls.Add(Me.txtAdditionalFilesSource)
        Me.pnlEditProfileFields.Controls.Add(Me.lblAdditionalFilesSource)
        Me.pnlEditProfileFields.Controls.Add(Me.lblManifestFilename)
        Me.pnlEditProfileFields.Controls.Add(Me.txtManifestFilename)
        Me.pnlEditProfileFields.Controls.Add(Me.lnkBrowseRootPath)
        Me.pnlEditProfileFields.Controls.Add(Me.lnkBrowseOtherFilesSource)
        Me.pnlEditProfileFields.Controls.Add(Me.lnkLessonXMLOptions)
        Me.pnlEditProfileFields.Controls.Add(Me.lblLessonFilename)
        Me.pnlEditProfileFields.Controls.Add(Me.chkDontPackageMedia)
        Me.pnlEditProfileFields.Controls.Add(Me.lblZipFilename)
        Me.pnlEditProfileFields.Controls.Add(Me.txtZipFilename)
        Me.pnlEditProfileFields.Controls.Add(Me.txtLessonFilename)
        Me.pnlEditProfileFields.Controls.Add(Me.txtOtherFiles)
        Me.pnlEditProfileFields.Controls.Add(Me.txtMedia)
        Me.pnlEditProfileFields.Controls.Add(Me.txtData)
        Me.pnlEditProfileFields.Controls.Add(Me.txtRootPath)
        Me.pnlEditProfileFields.Controls.Add(Me.txtOtherFilesSource)
        Me.pnlEditProfileFields.Controls.Add(Me.lblOtherFiles)
        Me.pnlEditProfileFields.Controls.Add(Me.lblMedia)
        Me.pnlEditProfileFields.Controls.Add(Me.lblData)
        Me.pnlEditProfileFields.Controls.Add(Me.lblRootPath)
        Me.pnlEditProfileFields.Controls.Add(Me.lblOtherFilesSource)
        Me.pnlEditProfileFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlEditProfileFields.Location = New System.Drawing.Point(0, 0)
        Me.pnlEditProfileFields.MinimumSize = New System.Drawing.Size(270, 0)
        Me.pnlEditProfileFields.Name = "pnlEditProfileFields"
        Me.pnlEditProfileFields.Size = New System.Drawing.Size(286, 648)
        Me.pnlEditProfileFields.TabIndex = 0
        '
        'lblMediaSourcePath
        '
        Me.lblMediaSourcePath.AutoSize = True
        Me.lblMediaSourcePath.Location = New System.Drawing.Point(29, 588)
        Me.lblMediaSourcePath.Name = "lblMediaSourcePath"
        Me.lblMediaSourcePath.Size = New System.Drawing.Size(81, 15)
        Me.lblMediaSourcePath.TabIndex = 26
        Me.lblMediaSourcePath.Text = "Media source:"
        '
        'chkIsUnifiedManifest
        '
        Me.chkIsUnifiedManifest.AutoSize = True
        Me.chkIsUnifiedManifest.Location = New System.Drawing.Point(32, 435)
        Me.chkIsUnifiedManifest.Name = "chkIsUnifiedManifest"
        Me.chkIsUnifiedManifest.Size = New System.Drawing.Size(229, 19)
        Me.chkIsUnifiedManifest.TabIndex = 20
        Me.chkIsUnifiedManifest.Text = "Profile is designed for unified manifest"
        Me.chkIsUnifiedManifest.UseVisualStyleBackColor = True
        '
        'lblAdditionalFiles
        '
        Me.lblAdditionalFiles.AutoSize = True
        Me.lblAdditionalFiles.Location = New System.Drawing.Point(29, 520)
        Me.lblAdditionalFiles.Name = "lblAdditionalFiles"
        Me.lblAdditionalFiles.Size = New System.Drawing.Size(89, 15)
        Me.lblAdditionalFiles.TabIndex = 24
        Me.lblAdditionalFiles.Text = "Additional files:"
        '
        'lblAdditionalFilesSource
        '
        Me.lblAdditionalFilesSource.AutoSize = True
        Me.lblAdditionalFilesSource.Location = New System.Drawing.Point(29, 476)
        Me.lblAdditionalFilesSource.Name = "lblAdditionalFilesSource"
        Me.lblAdditionalFilesSource.Size = New System.Drawing.Size(127, 15)
        Me.lblAdditionalFilesSource.TabIndex = 21
        Me.lblAdditionalFilesSource.Text = "Additional files source:"
        '
        'lblManifestFilename
        '
        Me.lblManifestFilename.AutoSize = True
        Me.lblManifestFilename.Location = New System.Drawing.Point(29, 388)
        Me.lblManifestFilename.Name = "lblManifestFilename"
        Me.lblManifestFilename.Size = New System.Drawing.Size(107, 15)
        Me.lblManifestFilename.TabIndex = 18
        Me.lblManifestFilename.Text = "Manifest Filename:"
        '
        'lblLessonFilename
        '
        Me.lblLessonFilename.AutoSize = True
        Me.lblLessonFilename.Location = New System.Drawing.Point(29, 288)
        Me.lblLessonFilename.Name = "lblLessonFilename"
        Me.lblLessonFilename.Size = New System.Drawing.Size(95, 15)
        Me.lblLessonFilename.TabIndex = 13
        Me.lblLessonFilename.Text = "Lesson filename:"
        '
        'chkDontPackageMedia
        '
        Me.chkDontPackageMedia.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkDontPackageMedia.AutoSize = True
        Me.chkDontPackageMedia.Location = New System.Drawing.Point(106, 169)
        Me.chkDontPackageMedia.Name = "chkDontPackageMedia"
        Me.chkDontPackageMedia.Size = New System.Drawing.Size(162, 19)
        Me.chkDontPackageMedia.TabIndex = 10
        Me.chkDontPackageMedia.Text = "Don't package media files"
        Me.chkDontPackageMedia.UseVisualStyleBackColor = True
        '
        'lblZipFilename
        '
        Me.lblZipFilename.AutoSize = True
        Me.lblZipFilename.Location = New System.Drawing.Point(29, 338)
        Me.lblZipFilename.Name = "lblZipFilename"
        Me.lblZipFilename.Size = New System.Drawing.Size(79, 15)
        Me.lblZipFilename.TabIndex = 16
        Me.lblZipFilename.Text = ".ZIP filename:"
        '
        'lblOtherFiles
        '
        Me.lblOtherFiles.AutoSize = True
        Me.lblOtherFiles.Location = New System.Drawing.Point(29, 220)
        Me.lblOtherFiles.Name = "lblOtherFiles"
        Me.lblOtherFiles.Size = New System.Drawing.Size(99, 15)
        Me.lblOtherFiles.TabIndex = 11
        Me.lblOtherFiles.Text = "Other (shell) files:"
        '
        'lblMedia
        '
        Me.lblMedia.AutoSize = True
        Me.lblMedia.Location = New System.Drawing.Point(29, 170)
        Me.lblMedia.Name = "lblMedia"
        Me.lblMedia.Size = New System.Drawing.Size(43, 15)
        Me.lblMedia.TabIndex = 8
        Me.lblMedia.Text = "Media:"
        '
        'lblData
        '
        Me.lblData.AutoSize = True
        Me.lblData.Location = New System.Drawing.Point(29, 121)
        Me.lblData.Name = "lblData"
        Me.lblData.Size = New System.Drawing.Size(34, 15)
        Me.lblData.TabIndex = 6
        Me.lblData.Text = "Data:"
        '
        'lblRootPath
        '
        Me.lblRootPath.AutoSize = True
        Me.lblRootPath.Location = New System.Drawing.Point(29, 71)
        Me.lblRootPath.Name = "lblRootPath"
        Me.lblRootPath.Size = New System.Drawing.Size(62, 15)
        Me.lblRootPath.TabIndex = 3
        Me.lblRootPath.Text = "Root path:"
        '
        'lblOtherFilesSource
        '
        Me.lblOtherFilesSource.AutoSize = True
        Me.lblOtherFilesSource.Location = New System.Drawing.Point(29, 3)
        Me.lblOtherFilesSource.Name = "lblOtherFilesSource"
        Me.lblOtherFilesSource.Size = New System.Drawing.Size(137, 15)
        Me.lblOtherFilesSource.TabIndex = 0
        Me.lblOtherFilesSource.Text = "Other (shell) files source:"
        '
        'pnlEditProfileTemplate
        '
        Me.pnlEditProfileTemplate.AutoScroll = True
        Me.pnlEditProfileTemplate.Controls.Add(Me.txtManifestTemplate)
        Me.pnlEditProfileTemplate.Controls.Add(Me.lblManifestTemplate)
        Me.pnlEditProfileTemplate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlEditProfileTemplate.Location = New System.Drawing.Point(0, 0)
        Me.pnlEditProfileTemplate.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlEditProfileTemplate.Name = "pnlEditProfileTemplate"
        Me.pnlEditProfileTemplate.Size = New System.Drawing.Size(346, 648)
        Me.pnlEditProfileTemplate.TabIndex = 0
        '
        'lblManifestTemplate
        '
        Me.lblManifestTemplate.AutoSize = True
        Me.lblManifestTemplate.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblManifestTemplate.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblManifestTemplate.Location = New System.Drawing.Point(-3, 3)
        Me.lblManifestTemplate.Name = "lblManifestTemplate"
        Me.lblManifestTemplate.Size = New System.Drawing.Size(108, 15)
        Me.lblManifestTemplate.TabIndex = 0
        Me.lblManifestTemplate.Text = "Manifest Template:"
        '
        'pnlEditHeader
        '
        Me.pnlEditHeader.AutoScroll = True
        Me.pnlEditHeader.Controls.Add(Me.lblOutputFlags)
        Me.pnlEditHeader.Controls.Add(Me.lblOptimizeFlags)
        Me.pnlEditHeader.Controls.Add(Me.lblProfileName)
        Me.pnlEditHeader.Controls.Add(Me.lblEditProfileHeader)
        Me.pnlEditHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlEditHeader.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlEditHeader.Name = "pnlEditHeader"
        Me.pnlEditHeader.Size = New System.Drawing.Size(414, 85)
        Me.pnlEditHeader.TabIndex = 0
        '
        'lblOutputFlags
        '
        Me.lblOutputFlags.AutoSize = True
        Me.lblOutputFlags.Enabled = False
        Me.lblOutputFlags.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.lblOutputFlags.Location = New System.Drawing.Point(326, 48)
        Me.lblOutputFlags.Name = "lblOutputFlags"
        Me.lblOutputFlags.Size = New System.Drawing.Size(13, 15)
        Me.lblOutputFlags.TabIndex = 3
        Me.lblOutputFlags.Text = "0"
        Me.lblOutputFlags.Visible = False
        '
        'lblOptimizeFlags
        '
        Me.lblOptimizeFlags.AutoSize = True
        Me.lblOptimizeFlags.Enabled = False
        Me.lblOptimizeFlags.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.lblOptimizeFlags.Location = New System.Drawing.Point(243, 48)
        Me.lblOptimizeFlags.Name = "lblOptimizeFlags"
        Me.lblOptimizeFlags.Size = New System.Drawing.Size(13, 15)
        Me.lblOptimizeFlags.TabIndex = 2
        Me.lblOptimizeFlags.Text = "0"
        Me.lblOptimizeFlags.Visible = False
        '
        'lblProfileName
        '
        Me.lblProfileName.AutoSize = True
        Me.lblProfileName.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblProfileName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lblProfileName.Location = New System.Drawing.Point(32, 48)
        Me.lblProfileName.Name = "lblProfileName"
        Me.lblProfileName.Size = New System.Drawing.Size(86, 15)
        Me.lblProfileName.TabIndex = 1
        Me.lblProfileName.Text = "lblProfileName"
        '
        'lblEditProfileHeader
        '
        Me.lblEditProfileHeader.AutoSize = True
        Me.lblEditProfileHeader.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEditProfileHeader.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.lblEditProfileHeader.Location = New System.Drawing.Point(31, 24)
        Me.lblEditProfileHeader.Name = "lblEditProfileHeader"
        Me.lblEditProfileHeader.Size = New System.Drawing.Size(159, 21)
        Me.lblEditProfileHeader.TabIndex = 0
        Me.lblEditProfileHeader.Text = "Edit Packaging Profile"
        '
        'pnlEditProfileApplyCancel
        '
        Me.pnlEditProfileApplyCancel.AutoScroll = True
        Me.pnlEditProfileApplyCancel.Controls.Add(Me.btnEditProfileReturn)
        Me.pnlEditProfileApplyCancel.Controls.Add(Me.btnEditProfileApply)
        Me.pnlEditProfileApplyCancel.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlEditProfileApplyCancel.Location = New System.Drawing.Point(0, 759)
        Me.pnlEditProfileApplyCancel.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlEditProfileApplyCancel.Name = "pnlEditProfileApplyCancel"
        Me.pnlEditProfileApplyCancel.Size = New System.Drawing.Size(644, 35)
        Me.pnlEditProfileApplyCancel.TabIndex = 2
        '
        'btnEditProfileReturn
        '
        Me.btnEditProfileReturn.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnEditProfileReturn.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnEditProfileReturn.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnEditProfileReturn.Location = New System.Drawing.Point(552, 0)
        Me.btnEditProfileReturn.Name = "btnEditProfileReturn"
        Me.btnEditProfileReturn.Size = New System.Drawing.Size(76, 24)
        Me.btnEditProfileReturn.TabIndex = 1
        Me.btnEditProfileReturn.Text = "Return"
        Me.btnEditProfileReturn.UseVisualStyleBackColor = True
        '
        'btnEditProfileApply
        '
        Me.btnEditProfileApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnEditProfileApply.Enabled = False
        Me.btnEditProfileApply.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnEditProfileApply.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnEditProfileApply.Location = New System.Drawing.Point(470, 0)
        Me.btnEditProfileApply.Name = "btnEditProfileApply"
        Me.btnEditProfileApply.Size = New System.Drawing.Size(76, 24)
        Me.btnEditProfileApply.TabIndex = 0
        Me.btnEditProfileApply.Text = "&Apply"
        Me.btnEditProfileApply.UseVisualStyleBackColor = True
        '
        'pnlEditProfileSeparator
        '
        Me.pnlEditProfileSeparator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlEditProfileSeparator.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.pnlEditProfileSeparator.Location = New System.Drawing.Point(0, 739)
        Me.pnlEditProfileSeparator.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlEditProfileSeparator.Name = "pnlEditProfileSeparator"
        Me.pnlEditProfileSeparator.Size = New System.Drawing.Size(644, 1)
        Me.pnlEditProfileSeparator.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(12, 393)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(147, 21)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "set size to 700,560"
        Me.Label1.Visible = False
        '
        'lnkViewProfileXML
        '
        Me.lnkViewProfileXML.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkViewProfileXML.AutoSize = True
        Me.lnkViewProfileXML.BackColor = System.Drawing.Color.Transparent
        Me.lnkViewProfileXML.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkViewProfileXML.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkViewProfileXML.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkViewProfileXML.Location = New System.Drawing.Point(245, 406)
        Me.lnkViewProfileXML.Name = "lnkViewProfileXML"
        Me.lnkViewProfileXML.Size = New System.Drawing.Size(96, 15)
        Me.lnkViewProfileXML.TabIndex = 11
        Me.lnkViewProfileXML.TabStop = True
        Me.lnkViewProfileXML.Text = "View profile XML"
        '
        'lnkDeleteProfile
        '
        Me.lnkDeleteProfile.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkDeleteProfile.AutoSize = True
        Me.lnkDeleteProfile.BackColor = System.Drawing.Color.Transparent
        Me.lnkDeleteProfile.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkDeleteProfile.LinkArea = New System.Windows.Forms.LinkArea(0, 27)
        Me.lnkDeleteProfile.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkDeleteProfile.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkDeleteProfile.Location = New System.Drawing.Point(25, 406)
        Me.lnkDeleteProfile.Name = "lnkDeleteProfile"
        Me.lnkDeleteProfile.Size = New System.Drawing.Size(143, 15)
        Me.lnkDeleteProfile.TabIndex = 8
        Me.lnkDeleteProfile.TabStop = True
        Me.lnkDeleteProfile.Text = "Delete the selected profile"
        '
        'lnkExportProfile
        '
        Me.lnkExportProfile.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkExportProfile.AutoSize = True
        Me.lnkExportProfile.BackColor = System.Drawing.Color.Transparent
        Me.lnkExportProfile.DisabledLinkColor = System.Drawing.SystemColors.MenuText
        Me.lnkExportProfile.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkExportProfile.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkExportProfile.Location = New System.Drawing.Point(245, 372)
        Me.lnkExportProfile.Name = "lnkExportProfile"
        Me.lnkExportProfile.Size = New System.Drawing.Size(143, 15)
        Me.lnkExportProfile.TabIndex = 10
        Me.lnkExportProfile.TabStop = True
        Me.lnkExportProfile.Text = "Export the selected profile"
        '
        'lnkCreateProfile
        '
        Me.lnkCreateProfile.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkCreateProfile.AutoSize = True
        Me.lnkCreateProfile.BackColor = System.Drawing.Color.Transparent
        Me.lnkCreateProfile.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkCreateProfile.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkCreateProfile.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkCreateProfile.Location = New System.Drawing.Point(25, 355)
        Me.lnkCreateProfile.Name = "lnkCreateProfile"
        Me.lnkCreateProfile.Size = New System.Drawing.Size(112, 15)
        Me.lnkCreateProfile.TabIndex = 5
        Me.lnkCreateProfile.TabStop = True
        Me.lnkCreateProfile.Text = "Create a new profile"
        '
        'lnkEditProfile
        '
        Me.lnkEditProfile.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkEditProfile.AutoSize = True
        Me.lnkEditProfile.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkEditProfile.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkEditProfile.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkEditProfile.Location = New System.Drawing.Point(25, 272)
        Me.lnkEditProfile.Name = "lnkEditProfile"
        Me.lnkEditProfile.Size = New System.Drawing.Size(130, 15)
        Me.lnkEditProfile.TabIndex = 0
        Me.lnkEditProfile.TabStop = True
        Me.lnkEditProfile.Text = "Edit the selected profile"
        '
        'lnkImportProfile
        '
        Me.lnkImportProfile.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkImportProfile.AutoSize = True
        Me.lnkImportProfile.BackColor = System.Drawing.Color.Transparent
        Me.lnkImportProfile.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkImportProfile.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkImportProfile.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkImportProfile.Location = New System.Drawing.Point(245, 355)
        Me.lnkImportProfile.Name = "lnkImportProfile"
        Me.lnkImportProfile.Size = New System.Drawing.Size(89, 15)
        Me.lnkImportProfile.TabIndex = 9
        Me.lnkImportProfile.TabStop = True
        Me.lnkImportProfile.Text = "Import a profile"
        '
        'lnkCopyProfile
        '
        Me.lnkCopyProfile.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkCopyProfile.AutoSize = True
        Me.lnkCopyProfile.BackColor = System.Drawing.Color.Transparent
        Me.lnkCopyProfile.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkCopyProfile.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkCopyProfile.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkCopyProfile.Location = New System.Drawing.Point(25, 372)
        Me.lnkCopyProfile.Name = "lnkCopyProfile"
        Me.lnkCopyProfile.Size = New System.Drawing.Size(138, 15)
        Me.lnkCopyProfile.TabIndex = 6
        Me.lnkCopyProfile.TabStop = True
        Me.lnkCopyProfile.Text = "Copy the selected profile"
        '
        'lnkRenameProfile
        '
        Me.lnkRenameProfile.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkRenameProfile.AutoSize = True
        Me.lnkRenameProfile.BackColor = System.Drawing.Color.Transparent
        Me.lnkRenameProfile.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkRenameProfile.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkRenameProfile.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkRenameProfile.Location = New System.Drawing.Point(25, 389)
        Me.lnkRenameProfile.Name = "lnkRenameProfile"
        Me.lnkRenameProfile.Size = New System.Drawing.Size(153, 15)
        Me.lnkRenameProfile.TabIndex = 7
        Me.lnkRenameProfile.TabStop = True
        Me.lnkRenameProfile.Text = "Rename the selected profile"
        '
        'txtMediaSourcePath
        '
        Me.txtMediaSourcePath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMediaSourcePath.BackColor = System.Drawing.SystemColors.Window
        Me.txtMediaSourcePath.Location = New System.Drawing.Point(32, 606)
        Me.txtMediaSourcePath.Name = "txtMediaSourcePath"
        Me.txtMediaSourcePath.Size = New System.Drawing.Size(236, 23)
        Me.txtMediaSourcePath.TabIndex = 27
        '
        'txtAdditionalFiles
        '
        Me.txtAdditionalFiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAdditionalFiles.BackColor = System.Drawing.SystemColors.Window
        Me.txtAdditionalFiles.Location = New System.Drawing.Point(32, 538)
        Me.txtAdditionalFiles.Name = "txtAdditionalFiles"
        Me.txtAdditionalFiles.Size = New System.Drawing.Size(236, 23)
        Me.txtAdditionalFiles.TabIndex = 25
        '
        'lnkBrowseAdditionalFilesSource
        '
        Me.lnkBrowseAdditionalFilesSource.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkBrowseAdditionalFilesSource.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkBrowseAdditionalFilesSource.AutoSize = True
        Me.lnkBrowseAdditionalFilesSource.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkBrowseAdditionalFilesSource.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkBrowseAdditionalFilesSource.Location = New System.Drawing.Point(214, 476)
        Me.lnkBrowseAdditionalFilesSource.Name = "lnkBrowseAdditionalFilesSource"
        Me.lnkBrowseAdditionalFilesSource.Size = New System.Drawing.Size(54, 15)
        Me.lnkBrowseAdditionalFilesSource.TabIndex = 23
        Me.lnkBrowseAdditionalFilesSource.TabStop = True
        Me.lnkBrowseAdditionalFilesSource.Text = "Browse..."
        '
        'txtAdditionalFilesSource
        '
        Me.txtAdditionalFilesSource.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAdditionalFilesSource.BackColor = System.Drawing.SystemColors.Window
        Me.txtAdditionalFilesSource.Location = New System.Drawing.Point(32, 494)
        Me.txtAdditionalFilesSource.Name = "txtAdditionalFilesSource"
        Me.txtAdditionalFilesSource.Size = New System.Drawing.Size(236, 23)
        Me.txtAdditionalFilesSource.TabIndex = 22
        '
        'txtManifestFilename
        '
        Me.txtManifestFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtManifestFilename.BackColor = System.Drawing.SystemColors.Window
        Me.txtManifestFilename.Location = New System.Drawing.Point(32, 406)
        Me.txtManifestFilename.Name = "txtManifestFilename"
        Me.txtManifestFilename.Size = New System.Drawing.Size(236, 23)
        Me.txtManifestFilename.TabIndex = 19
        '
        'lnkBrowseRootPath
        '
        Me.lnkBrowseRootPath.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkBrowseRootPath.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkBrowseRootPath.AutoSize = True
        Me.lnkBrowseRootPath.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkBrowseRootPath.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkBrowseRootPath.Location = New System.Drawing.Point(214, 71)
        Me.lnkBrowseRootPath.Name = "lnkBrowseRootPath"
        Me.lnkBrowseRootPath.Size = New System.Drawing.Size(54, 15)
        Me.lnkBrowseRootPath.TabIndex = 5
        Me.lnkBrowseRootPath.TabStop = True
        Me.lnkBrowseRootPath.Text = "Browse..."
        '
        'lnkBrowseOtherFilesSource
        '
        Me.lnkBrowseOtherFilesSource.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkBrowseOtherFilesSource.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkBrowseOtherFilesSource.AutoSize = True
        Me.lnkBrowseOtherFilesSource.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkBrowseOtherFilesSource.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkBrowseOtherFilesSource.Location = New System.Drawing.Point(214, 3)
        Me.lnkBrowseOtherFilesSource.Name = "lnkBrowseOtherFilesSource"
        Me.lnkBrowseOtherFilesSource.Size = New System.Drawing.Size(54, 15)
        Me.lnkBrowseOtherFilesSource.TabIndex = 2
        Me.lnkBrowseOtherFilesSource.TabStop = True
        Me.lnkBrowseOtherFilesSource.Text = "Browse..."
        '
        'lnkLessonXMLOptions
        '
        Me.lnkLessonXMLOptions.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkLessonXMLOptions.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkLessonXMLOptions.AutoSize = True
        Me.lnkLessonXMLOptions.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkLessonXMLOptions.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkLessonXMLOptions.Location = New System.Drawing.Point(155, 288)
        Me.lnkLessonXMLOptions.Name = "lnkLessonXMLOptions"
        Me.lnkLessonXMLOptions.Size = New System.Drawing.Size(113, 15)
        Me.lnkLessonXMLOptions.TabIndex = 15
        Me.lnkLessonXMLOptions.TabStop = True
        Me.lnkLessonXMLOptions.Text = "Lesson XML options"
        '
        'txtZipFilename
        '
        Me.txtZipFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtZipFilename.BackColor = System.Drawing.SystemColors.Window
        Me.txtZipFilename.Location = New System.Drawing.Point(32, 356)
        Me.txtZipFilename.Name = "txtZipFilename"
        Me.txtZipFilename.Size = New System.Drawing.Size(236, 23)
        Me.txtZipFilename.TabIndex = 17
        '
        'txtLessonFilename
        '
        Me.txtLessonFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLessonFilename.BackColor = System.Drawing.SystemColors.Window
        Me.txtLessonFilename.Location = New System.Drawing.Point(32, 306)
        Me.txtLessonFilename.Name = "txtLessonFilename"
        Me.txtLessonFilename.Size = New System.Drawing.Size(236, 23)
        Me.txtLessonFilename.TabIndex = 14
        '
        'txtOtherFiles
        '
        Me.txtOtherFiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOtherFiles.BackColor = System.Drawing.SystemColors.Window
        Me.txtOtherFiles.Location = New System.Drawing.Point(32, 238)
        Me.txtOtherFiles.Name = "txtOtherFiles"
        Me.txtOtherFiles.Size = New System.Drawing.Size(236, 23)
        Me.txtOtherFiles.TabIndex = 12
        '
        'txtMedia
        '
        Me.txtMedia.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMedia.BackColor = System.Drawing.SystemColors.Window
        Me.txtMedia.Location = New System.Drawing.Point(32, 188)
        Me.txtMedia.Name = "txtMedia"
        Me.txtMedia.Size = New System.Drawing.Size(236, 23)
        Me.txtMedia.TabIndex = 9
        '
        'txtData
        '
        Me.txtData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtData.BackColor = System.Drawing.SystemColors.Window
        Me.txtData.Location = New System.Drawing.Point(32, 139)
        Me.txtData.Name = "txtData"
        Me.txtData.Size = New System.Drawing.Size(236, 23)
        Me.txtData.TabIndex = 7
        '
        'txtRootPath
        '
        Me.txtRootPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRootPath.BackColor = System.Drawing.SystemColors.Window
        Me.txtRootPath.Location = New System.Drawing.Point(33, 89)
        Me.txtRootPath.Name = "txtRootPath"
        Me.txtRootPath.Size = New System.Drawing.Size(236, 23)
        Me.txtRootPath.TabIndex = 4
        '
        'txtOtherFilesSource
        '
        Me.txtOtherFilesSource.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOtherFilesSource.BackColor = System.Drawing.SystemColors.Window
        Me.txtOtherFilesSource.Location = New System.Drawing.Point(32, 21)
        Me.txtOtherFilesSource.Name = "txtOtherFilesSource"
        Me.txtOtherFilesSource.Size = New System.Drawing.Size(236, 23)
        Me.txtOtherFilesSource.TabIndex = 1
        '
        'txtManifestTemplate
        '
        Me.txtManifestTemplate.AcceptsReturn = True
        Me.txtManifestTemplate.AcceptsTab = True
        Me.txtManifestTemplate.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtManifestTemplate.Location = New System.Drawing.Point(0, 21)
        Me.txtManifestTemplate.Multiline = True
        Me.txtManifestTemplate.Name = "txtManifestTemplate"
        Me.txtManifestTemplate.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtManifestTemplate.Size = New System.Drawing.Size(333, 614)
        Me.txtManifestTemplate.TabIndex = 1
        Me.txtManifestTemplate.WordWrap = False
        '
        'txtCreateCopyRenameProfileName
        '
        Me.txtCreateCopyRenameProfileName.BackColor = System.Drawing.SystemColors.Window
        Me.txtCreateCopyRenameProfileName.Location = New System.Drawing.Point(28, 85)
        Me.txtCreateCopyRenameProfileName.Name = "txtCreateCopyRenameProfileName"
        Me.txtCreateCopyRenameProfileName.Size = New System.Drawing.Size(378, 23)
        Me.txtCreateCopyRenameProfileName.TabIndex = 2
        '
        'frmProfileEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(979, 821)
        Me.Controls.Add(Me.pnlProfileList)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.pnlEditProfile)
        Me.Controls.Add(Me.pnlCreateCopyRename)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(414, 39)
        Me.Name = "frmProfileEditor"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Packaging Profiles Editor"
        Me.pnlProfileList.ResumeLayout(False)
        Me.pnlProfileListFields.ResumeLayout(False)
        Me.pnlProfileListFields.PerformLayout()
        Me.pnlProfileListSaveClose.ResumeLayout(False)
        Me.pnlCreateCopyRename.ResumeLayout(False)
        Me.pnlCreateCopyRenameSaveClose.ResumeLayout(False)
        Me.pnlCreateCopyRenameFields.ResumeLayout(False)
        Me.pnlCreateCopyRenameFields.PerformLayout()
        Me.pnlEditProfile.ResumeLayout(False)
        Me.splitContainerEditProfile.Panel1.ResumeLayout(False)
        Me.splitContainerEditProfile.Panel2.ResumeLayout(False)
        CType(Me.splitContainerEditProfile, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitContainerEditProfile.ResumeLayout(False)
        Me.pnlEditProfileFields.ResumeLayout(False)
        Me.pnlEditProfileFields.PerformLayout()
        Me.pnlEditProfileTemplate.ResumeLayout(False)
        Me.pnlEditProfileTemplate.PerformLayout()
        Me.pnlEditHeader.ResumeLayout(False)
        Me.pnlEditHeader.PerformLayout()
        Me.pnlEditProfileApplyCancel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnSaveChanges As System.Windows.Forms.Button
    Friend WithEvents pnlProfileListSeparator As System.Windows.Forms.Panel
    Friend WithEvents pnlProfileList As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnlProfileListSaveClose As System.Windows.Forms.Panel
    Friend WithEvents pnlProfileListFields As System.Windows.Forms.Panel
    Friend WithEvents lnkViewProfileXML As LinkLabelEx
    Friend WithEvents lnkDeleteProfile As LinkLabelEx
    Friend WithEvents lblAdditionalActions As System.Windows.Forms.Label
    Friend WithEvents lnkExportProfile As LinkLabelEx
    Friend WithEvents lnkCreateProfile As LinkLabelEx
    Friend WithEvents lblProfileList As System.Windows.Forms.Label
    Friend WithEvents lnkEditProfile As LinkLabelEx
    Friend WithEvents lnkImportProfile As LinkLabelEx
    Friend WithEvents lstProfiles As System.Windows.Forms.ListBox
    Friend WithEvents lblPackagingProfiles As System.Windows.Forms.Label
    Friend WithEvents lnkCopyProfile As LinkLabelEx
    Friend WithEvents lnkRenameProfile As LinkLabelEx
    Friend WithEvents btnCreateCopyRenameProfileCancel As System.Windows.Forms.Button
    Friend WithEvents btnCreateCopyRenameProfileSave As System.Windows.Forms.Button
    Friend WithEvents pnlCreateCopyRenameSeparator As System.Windows.Forms.Panel
    Friend WithEvents pnlCreateCopyRename As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnlCreateCopyRenameFields As System.Windows.Forms.Panel
    Friend WithEvents txtCreateCopyRenameProfileName As TextBoxEx
    Friend WithEvents lblCreateCopyRenameProfileError As System.Windows.Forms.Label
    Friend WithEvents lblCreateCopyRenameProfileName As System.Windows.Forms.Label
    Friend WithEvents lblCreateCopyRenameHeader As System.Windows.Forms.Label
    Friend WithEvents pnlCreateCopyRenameSaveClose As System.Windows.Forms.Panel
    Friend WithEvents cdlOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents fbd As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents cdlSave As System.Windows.Forms.SaveFileDialog
    Friend WithEvents pnlEditProfile As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents splitContainerEditProfile As System.Windows.Forms.SplitContainer
    Friend WithEvents pnlEditProfileFields As System.Windows.Forms.Panel
    Friend WithEvents lnkBrowseRootPath As LinkLabelEx
    Friend WithEvents lnkBrowseOtherFilesSource As LinkLabelEx
    Friend WithEvents lnkLessonXMLOptions As LinkLabelEx
    Friend WithEvents lblLessonFilename As System.Windows.Forms.Label
    Friend WithEvents chkDontPackageMedia As System.Windows.Forms.CheckBox
    Friend WithEvents lblZipFilename As System.Windows.Forms.Label
    Friend WithEvents txtZipFilename As TextBoxEx
    Friend WithEvents txtLessonFilename As TextBoxEx
    Friend WithEvents txtOtherFiles As TextBoxEx
    Friend WithEvents txtMedia As TextBoxEx
    Friend WithEvents txtData As TextBoxEx
    Friend WithEvents txtRootPath As TextBoxEx
    Friend WithEvents txtOtherFilesSource As TextBoxEx
    Friend WithEvents lblOtherFiles As System.Windows.Forms.Label
    Friend WithEvents lblMedia As System.Windows.Forms.Label
    Friend WithEvents lblData As System.Windows.Forms.Label
    Friend WithEvents lblRootPath As System.Windows.Forms.Label
    Friend WithEvents lblOtherFilesSource As System.Windows.Forms.Label
    Friend WithEvents pnlEditProfileTemplate As System.Windows.Forms.Panel
    Friend WithEvents txtManifestTemplate As TextBoxEx
    Friend WithEvents lblManifestTemplate As System.Windows.Forms.Label
    Friend WithEvents pnlEditHeader As System.Windows.Forms.Panel
    Friend WithEvents lblOutputFlags As System.Windows.Forms.Label
    Friend WithEvents lblOptimizeFlags As System.Windows.Forms.Label
    Friend WithEvents lblProfileName As System.Windows.Forms.Label
    Friend WithEvents lblEditProfileHeader As System.Windows.Forms.Label
    Friend WithEvents pnlEditProfileApplyCancel As System.Windows.Forms.Panel
    Friend WithEvents btnEditProfileReturn As System.Windows.Forms.Button
    Friend WithEvents btnEditProfileApply As System.Windows.Forms.Button
    Friend WithEvents pnlEditProfileSeparator As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblManifestFilename As System.Windows.Forms.Label
    Friend WithEvents txtManifestFilename As TextBoxEx
    Friend WithEvents chkIsUnifiedManifest As System.Windows.Forms.CheckBox
    Friend WithEvents lnkBrowseAdditionalFilesSource As LinkLabelEx
    Friend WithEvents txtAdditionalFilesSource As TextBoxEx
    Friend WithEvents lblAdditionalFilesSource As System.Windows.Forms.Label
    Friend WithEvents txtAdditionalFiles As TextBoxEx
    Friend WithEvents lblAdditionalFiles As System.Windows.Forms.Label
    Friend WithEvents txtMediaSourcePath As TextBoxEx
    Friend WithEvents lblMediaSourcePath As System.Windows.Forms.Label
End Class
