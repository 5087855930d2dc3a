<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DatabaseManager
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.btnChangeConnectionCancel = New System.Windows.Forms.Button()
        Me.btnChangeDBModeCancel = New System.Windows.Forms.Button()
        Me.pnlDBMode = New System.Windows.Forms.Panel()
        Me.btnChangeDBModeApply = New System.Windows.Forms.Button()
        Me.cboDBMode = New System.Windows.Forms.ComboBox()
        Me.lblDBMode = New System.Windows.Forms.Label()
        Me.btnValidateConnector = New System.Windows.Forms.Button()
        Me.lblChooseLessons = New System.Windows.Forms.Label()
        Me.lblDBTitle = New System.Windows.Forms.Label()
        Me.pnlSQLConnection = New System.Windows.Forms.Panel()
        Me.txtSQLConnectorPassword = New ImpressionPackager.TextBoxEx()
        Me.txtSQLConnectorUserID = New ImpressionPackager.TextBoxEx()
        Me.txtSQLConnectorCatalog = New ImpressionPackager.TextBoxEx()
        Me.txtSQLDataSource = New ImpressionPackager.TextBoxEx()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblUsername = New System.Windows.Forms.Label()
        Me.lblCatalog = New System.Windows.Forms.Label()
        Me.lblDataSource = New System.Windows.Forms.Label()
        Me.pnlExpandedDisplay = New System.Windows.Forms.TableLayoutPanel()
        Me.lblMDBFilename = New System.Windows.Forms.Label()
        Me.cboDBList = New System.Windows.Forms.ComboBox()
        Me.pnlMDB = New System.Windows.Forms.Panel()
        Me.lblMDBDBType = New System.Windows.Forms.Label()
        Me.pnlSQL = New System.Windows.Forms.Panel()
        Me.lblSQLDBType = New System.Windows.Forms.Label()
        Me.ofd = New System.Windows.Forms.OpenFileDialog()
        Me.lnkSQLLoadCCTValues = New ImpressionPackager.LinkLabelEx()
        Me.dbValidator = New ImpressionPackager.DatabaseValidator()
        Me.lnkMDBUseCCTSettings = New ImpressionPackager.LinkLabelEx()
        Me.lnkMDBChangeDB = New ImpressionPackager.LinkLabelEx()
        Me.lnkMDBChangeDBMode = New ImpressionPackager.LinkLabelEx()
        Me.lnkSQLUseCCTSettings = New ImpressionPackager.LinkLabelEx()
        Me.lnkSQLChangeDBServer = New ImpressionPackager.LinkLabelEx()
        Me.lnkSQLChangeDBMode = New ImpressionPackager.LinkLabelEx()
        Me.pnlDBMode.SuspendLayout()
        Me.pnlSQLConnection.SuspendLayout()
        Me.pnlExpandedDisplay.SuspendLayout()
        Me.pnlMDB.SuspendLayout()
        Me.pnlSQL.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnChangeConnectionCancel
        '
        Me.btnChangeConnectionCancel.Location = New System.Drawing.Point(277, 244)
        Me.btnChangeConnectionCancel.Name = "btnChangeConnectionCancel"
        Me.btnChangeConnectionCancel.Size = New System.Drawing.Size(76, 23)
        Me.btnChangeConnectionCancel.TabIndex = 26
        Me.btnChangeConnectionCancel.Text = "Cancel"
        Me.btnChangeConnectionCancel.UseVisualStyleBackColor = True
        '
        'btnChangeDBModeCancel
        '
        Me.btnChangeDBModeCancel.Location = New System.Drawing.Point(277, 48)
        Me.btnChangeDBModeCancel.Name = "btnChangeDBModeCancel"
        Me.btnChangeDBModeCancel.Size = New System.Drawing.Size(76, 23)
        Me.btnChangeDBModeCancel.TabIndex = 14
        Me.btnChangeDBModeCancel.Text = "Cancel"
        Me.btnChangeDBModeCancel.UseVisualStyleBackColor = True
        '
        'pnlDBMode
        '
        Me.pnlDBMode.Controls.Add(Me.btnChangeDBModeCancel)
        Me.pnlDBMode.Controls.Add(Me.btnChangeDBModeApply)
        Me.pnlDBMode.Controls.Add(Me.cboDBMode)
        Me.pnlDBMode.Controls.Add(Me.lblDBMode)
        Me.pnlDBMode.Location = New System.Drawing.Point(3, 3)
        Me.pnlDBMode.Name = "pnlDBMode"
        Me.pnlDBMode.Size = New System.Drawing.Size(360, 93)
        Me.pnlDBMode.TabIndex = 23
        '
        'btnChangeDBModeApply
        '
        Me.btnChangeDBModeApply.Location = New System.Drawing.Point(195, 48)
        Me.btnChangeDBModeApply.Name = "btnChangeDBModeApply"
        Me.btnChangeDBModeApply.Size = New System.Drawing.Size(76, 23)
        Me.btnChangeDBModeApply.TabIndex = 13
        Me.btnChangeDBModeApply.Text = "Apply"
        Me.btnChangeDBModeApply.UseVisualStyleBackColor = True
        '
        'cboDBMode
        '
        Me.cboDBMode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboDBMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDBMode.FormattingEnabled = True
        Me.cboDBMode.Items.AddRange(New Object() {"Microsoft Access MDB files", "Microsoft SQL Server "})
        Me.cboDBMode.Location = New System.Drawing.Point(3, 15)
        Me.cboDBMode.Name = "cboDBMode"
        Me.cboDBMode.Size = New System.Drawing.Size(351, 23)
        Me.cboDBMode.TabIndex = 11
        '
        'lblDBMode
        '
        Me.lblDBMode.AutoSize = True
        Me.lblDBMode.Location = New System.Drawing.Point(0, -3)
        Me.lblDBMode.Name = "lblDBMode"
        Me.lblDBMode.Size = New System.Drawing.Size(92, 15)
        Me.lblDBMode.TabIndex = 12
        Me.lblDBMode.Text = "Database mode:"
        '
        'btnValidateConnector
        '
        Me.btnValidateConnector.Location = New System.Drawing.Point(137, 244)
        Me.btnValidateConnector.Name = "btnValidateConnector"
        Me.btnValidateConnector.Size = New System.Drawing.Size(134, 23)
        Me.btnValidateConnector.TabIndex = 25
        Me.btnValidateConnector.Text = "Validate connection"
        Me.btnValidateConnector.UseVisualStyleBackColor = True
        '
        'lblChooseLessons
        '
        Me.lblChooseLessons.AutoSize = True
        Me.lblChooseLessons.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblChooseLessons.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.lblChooseLessons.Location = New System.Drawing.Point(0, -3)
        Me.lblChooseLessons.Name = "lblChooseLessons"
        Me.lblChooseLessons.Size = New System.Drawing.Size(222, 21)
        Me.lblChooseLessons.TabIndex = 25
        Me.lblChooseLessons.Text = "SQL Server Connection Details"
        '
        'lblDBTitle
        '
        Me.lblDBTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDBTitle.AutoEllipsis = True
        Me.lblDBTitle.Font = New System.Drawing.Font("Segoe UI", 18.0!)
        Me.lblDBTitle.Location = New System.Drawing.Point(6, 8)
        Me.lblDBTitle.Name = "lblDBTitle"
        Me.lblDBTitle.Size = New System.Drawing.Size(1169, 32)
        Me.lblDBTitle.TabIndex = 26
        Me.lblDBTitle.Text = "lblDBTitle"
        '
        'pnlSQLConnection
        '
        Me.pnlSQLConnection.Controls.Add(Me.btnChangeConnectionCancel)
        Me.pnlSQLConnection.Controls.Add(Me.btnValidateConnector)
        Me.pnlSQLConnection.Controls.Add(Me.lblChooseLessons)
        Me.pnlSQLConnection.Controls.Add(Me.lnkSQLLoadCCTValues)
        Me.pnlSQLConnection.Controls.Add(Me.txtSQLConnectorPassword)
        Me.pnlSQLConnection.Controls.Add(Me.txtSQLConnectorUserID)
        Me.pnlSQLConnection.Controls.Add(Me.txtSQLConnectorCatalog)
        Me.pnlSQLConnection.Controls.Add(Me.txtSQLDataSource)
        Me.pnlSQLConnection.Controls.Add(Me.lblPassword)
        Me.pnlSQLConnection.Controls.Add(Me.lblUsername)
        Me.pnlSQLConnection.Controls.Add(Me.lblCatalog)
        Me.pnlSQLConnection.Controls.Add(Me.lblDataSource)
        Me.pnlSQLConnection.Location = New System.Drawing.Point(3, 102)
        Me.pnlSQLConnection.Name = "pnlSQLConnection"
        Me.pnlSQLConnection.Size = New System.Drawing.Size(360, 284)
        Me.pnlSQLConnection.TabIndex = 24
        '
        'txtSQLConnectorPassword
        '
        Me.txtSQLConnectorPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSQLConnectorPassword.Location = New System.Drawing.Point(1, 204)
        Me.txtSQLConnectorPassword.Name = "txtSQLConnectorPassword"
        Me.txtSQLConnectorPassword.Size = New System.Drawing.Size(352, 23)
        Me.txtSQLConnectorPassword.TabIndex = 20
        Me.txtSQLConnectorPassword.Text = "txtSQLConnectorPassword"
        '
        'txtSQLConnectorUserID
        '
        Me.txtSQLConnectorUserID.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSQLConnectorUserID.Location = New System.Drawing.Point(2, 154)
        Me.txtSQLConnectorUserID.Name = "txtSQLConnectorUserID"
        Me.txtSQLConnectorUserID.Size = New System.Drawing.Size(351, 23)
        Me.txtSQLConnectorUserID.TabIndex = 19
        Me.txtSQLConnectorUserID.Text = "txtSQLConnectorUserID"
        '
        'txtSQLConnectorCatalog
        '
        Me.txtSQLConnectorCatalog.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSQLConnectorCatalog.Location = New System.Drawing.Point(2, 104)
        Me.txtSQLConnectorCatalog.Name = "txtSQLConnectorCatalog"
        Me.txtSQLConnectorCatalog.Size = New System.Drawing.Size(351, 23)
        Me.txtSQLConnectorCatalog.TabIndex = 18
        Me.txtSQLConnectorCatalog.Text = "txtSQLConnectorCatalog"
        '
        'txtSQLDataSource
        '
        Me.txtSQLDataSource.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSQLDataSource.Location = New System.Drawing.Point(1, 54)
        Me.txtSQLDataSource.Name = "txtSQLDataSource"
        Me.txtSQLDataSource.Size = New System.Drawing.Size(352, 23)
        Me.txtSQLDataSource.TabIndex = 17
        Me.txtSQLDataSource.Text = "txtSQLDataSource"
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(0, 186)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(119, 15)
        Me.lblPassword.TabIndex = 16
        Me.lblPassword.Text = "Connector password:"
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblUsername
        '
        Me.lblUsername.AutoSize = True
        Me.lblUsername.Location = New System.Drawing.Point(-2, 136)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(121, 15)
        Me.lblUsername.TabIndex = 15
        Me.lblUsername.Text = "Connector username:"
        Me.lblUsername.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblCatalog
        '
        Me.lblCatalog.AutoSize = True
        Me.lblCatalog.Location = New System.Drawing.Point(-2, 86)
        Me.lblCatalog.Name = "lblCatalog"
        Me.lblCatalog.Size = New System.Drawing.Size(108, 15)
        Me.lblCatalog.TabIndex = 14
        Me.lblCatalog.Text = "Connector catalog:"
        Me.lblCatalog.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblDataSource
        '
        Me.lblDataSource.AutoSize = True
        Me.lblDataSource.Location = New System.Drawing.Point(-1, 36)
        Me.lblDataSource.Name = "lblDataSource"
        Me.lblDataSource.Size = New System.Drawing.Size(72, 15)
        Me.lblDataSource.TabIndex = 13
        Me.lblDataSource.Text = "Data source:"
        Me.lblDataSource.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'pnlExpandedDisplay
        '
        Me.pnlExpandedDisplay.ColumnCount = 1
        Me.pnlExpandedDisplay.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.pnlExpandedDisplay.Controls.Add(Me.pnlDBMode, 0, 0)
        Me.pnlExpandedDisplay.Controls.Add(Me.pnlSQLConnection, 0, 1)
        Me.pnlExpandedDisplay.Controls.Add(Me.dbValidator, 0, 2)
        Me.pnlExpandedDisplay.Location = New System.Drawing.Point(598, 43)
        Me.pnlExpandedDisplay.Name = "pnlExpandedDisplay"
        Me.pnlExpandedDisplay.RowCount = 3
        Me.pnlExpandedDisplay.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlExpandedDisplay.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlExpandedDisplay.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.pnlExpandedDisplay.Size = New System.Drawing.Size(408, 586)
        Me.pnlExpandedDisplay.TabIndex = 29
        '
        'lblMDBFilename
        '
        Me.lblMDBFilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMDBFilename.AutoEllipsis = True
        Me.lblMDBFilename.ForeColor = System.Drawing.SystemColors.GrayText
        Me.lblMDBFilename.Location = New System.Drawing.Point(0, 15)
        Me.lblMDBFilename.Name = "lblMDBFilename"
        Me.lblMDBFilename.Size = New System.Drawing.Size(550, 15)
        Me.lblMDBFilename.TabIndex = 3
        Me.lblMDBFilename.Text = "C:\Users\jsmith\Desktop\Training\Test database\Training_Sample.MDB"
        '
        'cboDBList
        '
        Me.cboDBList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboDBList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDBList.FormattingEnabled = True
        Me.cboDBList.Location = New System.Drawing.Point(3, 15)
        Me.cboDBList.Name = "cboDBList"
        Me.cboDBList.Size = New System.Drawing.Size(544, 23)
        Me.cboDBList.TabIndex = 3
        '
        'pnlMDB
        '
        Me.pnlMDB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlMDB.Controls.Add(Me.lnkMDBUseCCTSettings)
        Me.pnlMDB.Controls.Add(Me.lblMDBFilename)
        Me.pnlMDB.Controls.Add(Me.lnkMDBChangeDB)
        Me.pnlMDB.Controls.Add(Me.lnkMDBChangeDBMode)
        Me.pnlMDB.Controls.Add(Me.lblMDBDBType)
        Me.pnlMDB.Location = New System.Drawing.Point(9, 123)
        Me.pnlMDB.Name = "pnlMDB"
        Me.pnlMDB.Size = New System.Drawing.Size(556, 74)
        Me.pnlMDB.TabIndex = 28
        '
        'lblMDBDBType
        '
        Me.lblMDBDBType.AutoSize = True
        Me.lblMDBDBType.Location = New System.Drawing.Point(0, -3)
        Me.lblMDBDBType.Name = "lblMDBDBType"
        Me.lblMDBDBType.Size = New System.Drawing.Size(223, 15)
        Me.lblMDBDBType.TabIndex = 0
        Me.lblMDBDBType.Text = "Microsoft Access MDB Content Database"
        '
        'pnlSQL
        '
        Me.pnlSQL.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlSQL.Controls.Add(Me.lnkSQLUseCCTSettings)
        Me.pnlSQL.Controls.Add(Me.lnkSQLChangeDBServer)
        Me.pnlSQL.Controls.Add(Me.cboDBList)
        Me.pnlSQL.Controls.Add(Me.lnkSQLChangeDBMode)
        Me.pnlSQL.Controls.Add(Me.lblSQLDBType)
        Me.pnlSQL.Location = New System.Drawing.Point(9, 43)
        Me.pnlSQL.Name = "pnlSQL"
        Me.pnlSQL.Size = New System.Drawing.Size(556, 74)
        Me.pnlSQL.TabIndex = 27
        '
        'lblSQLDBType
        '
        Me.lblSQLDBType.AutoSize = True
        Me.lblSQLDBType.Location = New System.Drawing.Point(0, -3)
        Me.lblSQLDBType.Name = "lblSQLDBType"
        Me.lblSQLDBType.Size = New System.Drawing.Size(160, 15)
        Me.lblSQLDBType.TabIndex = 0
        Me.lblSQLDBType.Text = "SQL Server Content Database"
        '
        'ofd
        '
        Me.ofd.Filter = "MDB Database Files (*.MDB)|*.MDB|All Files|*.*"
        Me.ofd.Title = "Open Impression Database"
        '
        'lnkSQLLoadCCTValues
        '
        Me.lnkSQLLoadCCTValues.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkSQLLoadCCTValues.AutoSize = True
        Me.lnkSQLLoadCCTValues.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkSQLLoadCCTValues.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkSQLLoadCCTValues.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkSQLLoadCCTValues.Location = New System.Drawing.Point(0, 248)
        Me.lnkSQLLoadCCTValues.Name = "lnkSQLLoadCCTValues"
        Me.lnkSQLLoadCCTValues.Size = New System.Drawing.Size(95, 15)
        Me.lnkSQLLoadCCTValues.TabIndex = 25
        Me.lnkSQLLoadCCTValues.TabStop = True
        Me.lnkSQLLoadCCTValues.Text = "Load CCT values"
        '
        'dbValidator
        '
        Me.dbValidator.AutoScroll = True
        Me.dbValidator.BackColor = System.Drawing.SystemColors.Window
        Me.dbValidator.ColorError = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(11, Byte), Integer))
        Me.dbValidator.ColorInformation = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.dbValidator.ColorSuccess = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(18, Byte), Integer))
        Me.dbValidator.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.dbValidator.ForeColor = System.Drawing.SystemColors.WindowText
        Me.dbValidator.Location = New System.Drawing.Point(3, 392)
        Me.dbValidator.Name = "dbValidator"
        Me.dbValidator.Size = New System.Drawing.Size(360, 192)
        Me.dbValidator.TabIndex = 8
        Me.dbValidator.TextDetails = "Select a database to continue."
        Me.dbValidator.TextHeader = "No database selected"
        Me.dbValidator.TextHeaderColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer))
        '
        'lnkMDBUseCCTSettings
        '
        Me.lnkMDBUseCCTSettings.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkMDBUseCCTSettings.AutoSize = True
        Me.lnkMDBUseCCTSettings.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkMDBUseCCTSettings.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkMDBUseCCTSettings.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkMDBUseCCTSettings.Location = New System.Drawing.Point(367, -3)
        Me.lnkMDBUseCCTSettings.Name = "lnkMDBUseCCTSettings"
        Me.lnkMDBUseCCTSettings.Size = New System.Drawing.Size(96, 15)
        Me.lnkMDBUseCCTSettings.TabIndex = 2
        Me.lnkMDBUseCCTSettings.TabStop = True
        Me.lnkMDBUseCCTSettings.Text = "Use CCT settings"
        '
        'lnkMDBChangeDB
        '
        Me.lnkMDBChangeDB.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkMDBChangeDB.AutoSize = True
        Me.lnkMDBChangeDB.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkMDBChangeDB.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkMDBChangeDB.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkMDBChangeDB.Location = New System.Drawing.Point(0, 36)
        Me.lnkMDBChangeDB.Name = "lnkMDBChangeDB"
        Me.lnkMDBChangeDB.Size = New System.Drawing.Size(98, 15)
        Me.lnkMDBChangeDB.TabIndex = 4
        Me.lnkMDBChangeDB.TabStop = True
        Me.lnkMDBChangeDB.Text = "Change database"
        '
        'lnkMDBChangeDBMode
        '
        Me.lnkMDBChangeDBMode.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkMDBChangeDBMode.AutoSize = True
        Me.lnkMDBChangeDBMode.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkMDBChangeDBMode.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkMDBChangeDBMode.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkMDBChangeDBMode.Location = New System.Drawing.Point(229, -3)
        Me.lnkMDBChangeDBMode.Name = "lnkMDBChangeDBMode"
        Me.lnkMDBChangeDBMode.Size = New System.Drawing.Size(132, 15)
        Me.lnkMDBChangeDBMode.TabIndex = 1
        Me.lnkMDBChangeDBMode.TabStop = True
        Me.lnkMDBChangeDBMode.Text = "Change database mode"
        '
        'lnkSQLUseCCTSettings
        '
        Me.lnkSQLUseCCTSettings.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkSQLUseCCTSettings.AutoSize = True
        Me.lnkSQLUseCCTSettings.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkSQLUseCCTSettings.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkSQLUseCCTSettings.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkSQLUseCCTSettings.Location = New System.Drawing.Point(304, -3)
        Me.lnkSQLUseCCTSettings.Name = "lnkSQLUseCCTSettings"
        Me.lnkSQLUseCCTSettings.Size = New System.Drawing.Size(96, 15)
        Me.lnkSQLUseCCTSettings.TabIndex = 2
        Me.lnkSQLUseCCTSettings.TabStop = True
        Me.lnkSQLUseCCTSettings.Text = "Use CCT settings"
        '
        'lnkSQLChangeDBServer
        '
        Me.lnkSQLChangeDBServer.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkSQLChangeDBServer.AutoSize = True
        Me.lnkSQLChangeDBServer.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkSQLChangeDBServer.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkSQLChangeDBServer.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkSQLChangeDBServer.Location = New System.Drawing.Point(0, 41)
        Me.lnkSQLChangeDBServer.Name = "lnkSQLChangeDBServer"
        Me.lnkSQLChangeDBServer.Size = New System.Drawing.Size(132, 15)
        Me.lnkSQLChangeDBServer.TabIndex = 4
        Me.lnkSQLChangeDBServer.TabStop = True
        Me.lnkSQLChangeDBServer.Text = "Change database server"
        '
        'lnkSQLChangeDBMode
        '
        Me.lnkSQLChangeDBMode.ActiveLinkColor = System.Drawing.SystemColors.Highlight
        Me.lnkSQLChangeDBMode.AutoSize = True
        Me.lnkSQLChangeDBMode.DisabledLinkColor = System.Drawing.SystemColors.GrayText
        Me.lnkSQLChangeDBMode.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkSQLChangeDBMode.LinkColor = System.Drawing.SystemColors.HotTrack
        Me.lnkSQLChangeDBMode.Location = New System.Drawing.Point(166, -3)
        Me.lnkSQLChangeDBMode.Name = "lnkSQLChangeDBMode"
        Me.lnkSQLChangeDBMode.Size = New System.Drawing.Size(132, 15)
        Me.lnkSQLChangeDBMode.TabIndex = 1
        Me.lnkSQLChangeDBMode.TabStop = True
        Me.lnkSQLChangeDBMode.Text = "Change database mode"
        '
        'DatabaseManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Controls.Add(Me.lblDBTitle)
        Me.Controls.Add(Me.pnlExpandedDisplay)
        Me.Controls.Add(Me.pnlMDB)
        Me.Controls.Add(Me.pnlSQL)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Name = "DatabaseManager"
        Me.Size = New System.Drawing.Size(1047, 656)
        Me.pnlDBMode.ResumeLayout(False)
        Me.pnlDBMode.PerformLayout()
        Me.pnlSQLConnection.ResumeLayout(False)
        Me.pnlSQLConnection.PerformLayout()
        Me.pnlExpandedDisplay.ResumeLayout(False)
        Me.pnlMDB.ResumeLayout(False)
        Me.pnlMDB.PerformLayout()
        Me.pnlSQL.ResumeLayout(False)
        Me.pnlSQL.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnChangeConnectionCancel As Button
    Friend WithEvents btnChangeDBModeCancel As Button
    Friend WithEvents pnlDBMode As Panel
    Friend WithEvents btnChangeDBModeApply As Button
    Friend WithEvents cboDBMode As System.Windows.Forms.ComboBox
    Friend WithEvents lblDBMode As System.Windows.Forms.Label
    Friend WithEvents btnValidateConnector As System.Windows.Forms.Button
    Friend WithEvents lblChooseLessons As System.Windows.Forms.Label
    Friend WithEvents lblDBTitle As System.Windows.Forms.Label
    Friend WithEvents lnkSQLLoadCCTValues As LinkLabelEx
    Friend WithEvents pnlSQLConnection As System.Windows.Forms.Panel
    Friend WithEvents txtSQLConnectorPassword As TextBoxEx
    Friend WithEvents txtSQLConnectorUserID As TextBoxEx
    Friend WithEvents txtSQLConnectorCatalog As TextBoxEx
    Friend WithEvents txtSQLDataSource As TextBoxEx
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents lblCatalog As System.Windows.Forms.Label
    Friend WithEvents lblDataSource As System.Windows.Forms.Label
    Friend WithEvents pnlExpandedDisplay As TableLayoutPanel
    Friend WithEvents dbValidator As DatabaseValidator
    Friend WithEvents lnkSQLChangeDBServer As LinkLabelEx
    Friend WithEvents lblMDBFilename As Label
    Friend WithEvents cboDBList As ComboBox
    Friend WithEvents pnlMDB As Panel
    Friend WithEvents lnkMDBChangeDB As LinkLabelEx
    Friend WithEvents lnkMDBChangeDBMode As LinkLabelEx
    Friend WithEvents lblMDBDBType As Label
    Friend WithEvents pnlSQL As Panel
    Friend WithEvents lnkSQLChangeDBMode As LinkLabelEx
    Friend WithEvents lblSQLDBType As Label
    Friend WithEvents ofd As OpenFileDialog
    Friend WithEvents lnkSQLUseCCTSettings As LinkLabelEx
    Friend WithEvents lnkMDBUseCCTSettings As LinkLabelEx
End Class
