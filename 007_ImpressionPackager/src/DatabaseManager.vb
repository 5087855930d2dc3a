Imports System.Collections.ObjectModel
Imports Impression.DB

''' <summary>
''' This control lets the user choose and validate the content database. The host window reacts to
''' its expand, collapse and changed events.
''' </summary>
Public Class DatabaseManager
    ' Events raised to the calling form

    ' Expand the user control
    Public Event ShowExpandedDisplay(sender As Object, e As EventArgs)
    ' Collapse the user control
    Public Event HideExpandedDisplay(sender As Object, e As EventArgs)

    ' Content database changed
    Public Event ContentDBChanged(sender As Object, e As EventArgs)

    '
    ' Privately handled properties
    '
    Private ignoreChangeEvents As Boolean = False
    Private settings As New DatabaseSettings
    Private contentDB As ContentDatabase = Nothing
    ''' <summary>
    ''' These are visibility snapshots taken when a change panel opens, restored by the matching
    ''' Cancel button.
    ''' </summary>
    Private changeModeSQLConnectionWasVisible As Boolean = False
    Private changeModeValidatorWasVisible As Boolean = False
    Private changeServerSQLConnectionWasVisible As Boolean = False
    Private changeServerValidatorWasVisible As Boolean = False

    '
    ' Form load
    '
    Private Sub DatabaseManager_Load(sender As Object, e As EventArgs) Handles Me.Load
        '
        ' Initialize the display
        '
        InitializeDisplay()
    End Sub

    '
    ' Initialize the display
    '
    Protected Sub InitializeDisplay()
        ' Set initial component values to blank state
        lblDBTitle.Text = "[no database selected]"
        ' The SQL and MDB panels share one location; only one of them is meant to be visible at a
        ' time.
        pnlSQL.Location = New Point(lblDBTitle.Left + 3, lblDBTitle.Top + lblDBTitle.Height + 3)
        pnlSQL.Visible = False

        pnlMDB.Location = pnlSQL.Location
        lblMDBFilename.Text = "[no database selected]"
        pnlMDB.Visible = True

        ' Hide the expanded display
        pnlExpandedDisplay.Location = New Point(80, pnlMDB.Top + pnlMDB.Height + 24)
        pnlDBMode.Visible = False
        pnlSQLConnection.Visible = False
        dbValidator.Visible = True

        ' Set the database validator contents
        dbValidator.TextHeader = "No database selected"
        dbValidator.TextHeaderColor = dbValidator.ColorInformation
        dbValidator.TextDetails = "Select a database to continue."
    End Sub

    '
    ' Return the currently loaded database title
    '
    Public ReadOnly Property ContentDatabase As ContentDatabase
        Get
            Return contentDB
        End Get
    End Property

    ''' <summary>
    ''' This returns an empty string rather than Nothing when no database is loaded.
    ''' </summary>
    Public ReadOnly Property ContentDatabaseTitle As String
        Get
            If ContentDatabase Is Nothing Then Return ""
            Return ContentDatabase.Title
        End Get
    End Property

    '
    ' Return the database mode
    '
    Public ReadOnly Property DatabaseMode As DatabaseSettings.DatabaseModes
        Get
            ' The combo item order has to match the DatabaseModes values, because the selected
            ' index is returned as the mode; with nothing selected this gives -1.
            Return cboDBMode.SelectedIndex
        End Get
    End Property

    '
    ' Return whether the connector validate may proceed
    '
    Public ReadOnly Property CanValidateConnector As Boolean
        Get
            ' All four fields must be non-empty; whitespace still counts as filled.
            Return Not txtSQLDataSource.Text = "" AndAlso Not txtSQLConnectorCatalog.Text = "" AndAlso Not txtSQLConnectorUserID.Text = "" AndAlso Not txtSQLConnectorPassword.Text = ""
        End Get
    End Property

    '
    ' Load settings into the form
    '
    Public Sub LoadDatabase()
        ' Start ignoring control change events
        ignoreChangeEvents = True

        '
        ' Initialize the display
        '
        lblDBTitle.Text = "[no database]"
        lblMDBFilename.Text = "[no database selected]"
        pnlMDB.Visible = False
        ' Unbinding the list fires SelectedIndexChanged, which ignoreChangeEvents swallows here.
        cboDBList.DataSource = Nothing
        pnlSQL.Visible = False

        '
        ' Load the database conection mode
        '
        cboDBMode.SelectedIndex = settings.DatabaseMode
        pnlDBMode.Visible = False

        ' Load the connection settings
        txtSQLDataSource.Text = settings.SQLDataSource
        txtSQLConnectorCatalog.Text = settings.SQLConnectorCatalog
        txtSQLConnectorUserID.Text = settings.SQLConnectorUserID
        txtSQLConnectorPassword.Text = settings.SQLConnectorPassword
        lnkSQLLoadCCTValues.Enabled = settings.HasCCTSQLSettings
        btnValidateConnector.Enabled = settings.CanValidateConnectorSettings
        pnlSQLConnection.Visible = False
        dbValidator.Visible = False
        ' Change events are re-enabled before connecting, because the SQL path below relies on the
        ' list handler running.
        ignoreChangeEvents = False

        ' Request the calling form show the expanded display
        RaiseEvent ShowExpandedDisplay(Me, New EventArgs())

        '
        ' Connect to the content database
        '
        If settings.DatabaseMode = DatabaseSettings.DatabaseModes.mdb Then
            '
            ' Connect to a Microsoft Access MDB database
            '
            pnlMDB.Width = ClientRectangle.Width
            pnlMDB.Visible = True
            dbValidator.Visible = True
            If settings.MDBFilename = "" Then
                '
                ' No database file has been chosen
                '
                lblDBTitle.Text = "[no database]"
                lblMDBFilename.Text = "[no database selected]"
                dbValidator.SetText(dbValidator.ColorInformation, "No database selected", "Select a database to continue.")
            Else
                '
                ' Attempt to connect to the new content database
                '
                Dim db As New MDBContentDatabase(settings.MDBFilename, settings.CurrentUser, settings.CurrentMachine)

                ' Load the database page
                lblDBTitle.Text = db.Title
                lblMDBFilename.Text = db.Filename

                ' contentDB is replaced only when validation passes. Callers that switch databases
                ' set it to Nothing before calling this.
                If dbValidator.ValidateContent(db) Then
                    ' Save the new content database
                    contentDB = db

                    ' Hide the database status information
                    dbValidator.Visible = False
                    RaiseEvent HideExpandedDisplay(Me, New EventArgs())
                End If
            End If
            ' This is raised whether or not validation passed, so listeners must check
            ' ContentDatabase for Nothing.
            RaiseEvent ContentDBChanged(Me, New EventArgs())

        ElseIf DatabaseMode = DatabaseSettings.DatabaseModes.sql Then
            '
            ' Connect to a Microsoft SQL database
            '
            pnlSQL.Width = ClientRectangle.Width
            pnlSQL.Visible = True
            dbValidator.Visible = True
            If Not CanValidateConnector Then
                '
                ' No connector string information
                '
                lblDBTitle.Text = "[no connector]"
                dbValidator.SetText(dbValidator.ColorInformation, "No connector specified", "Enter the connector information provided by your administrator.")
                pnlSQLConnection.Visible = True
                RaiseEvent ContentDBChanged(Me, New EventArgs())

            Else

                '
                ' Validate the connector
                '
                Dim dbConnection As New Impression.DB.SQLConnectorDatabase(txtSQLDataSource.Text, txtSQLConnectorCatalog.Text, txtSQLConnectorUserID.Text, txtSQLConnectorPassword.Text, settings.CurrentUser, settings.CurrentMachine)

                lblDBTitle.Text = "[no database]"
                If dbValidator.ValidateConnector(dbConnection) Then

                    '
                    ' Load the database list and select the current database
                    '
                    Dim dbList As ReadOnlyCollection(Of Impression.DB.SQLContentDatabase) = dbConnection.GetAccessibleContentDatabases()

                    ' Setting DataSource and SelectedItem both fire SelectedIndexChanged, so the
                    ' handler is muted here and run once below, after the final selection is
                    ' known, to avoid validating every intermediate item.
                    ignoreChangeEvents = True
                    cboDBList.DataSource = dbList
                    cboDBList.DisplayMember = "Title"
                    For Each db As Impression.DB.SQLContentDatabase In dbList
                        ' Catalog names are matched case-insensitively; if none matches, the first
                        ' listed database is used instead.
                        If db.ContentCatalog.ToLower() = settings.SQLDataCatalog.ToLower() Then
                            cboDBList.SelectedItem = db
                            Exit For
                        End If
                    Next
                    If cboDBList.SelectedIndex < 0 AndAlso cboDBList.Items.Count > 0 Then
                        cboDBList.SelectedIndex = 0
                    End If
                    ignoreChangeEvents = False
                    ' With an empty list the selection stays at -1 and the handler takes its
                    ' no-database branch. The handler ignores its arguments, so Nothing is passed.
                    cboDBList_SelectedIndexChanged(Nothing, Nothing)
                Else

                    ' Bad connection string
                    pnlSQLConnection.Visible = True
                    RaiseEvent ContentDBChanged(Me, New EventArgs())
                End If

            End If
        End If
    End Sub

    '
    ' Return the color components
    '
    Public ReadOnly Property ColorInformation As Color
        Get
            Return dbValidator.ColorInformation
        End Get
    End Property

    Public ReadOnly Property ColorSuccess As Color
        Get
            Return dbValidator.ColorSuccess
        End Get
    End Property

    Public ReadOnly Property ColorError As Color
        Get
            Return dbValidator.ColorError
        End Get
    End Property

    '
    ' Set the validator text
    '
    Public Sub SetValidatorText(headerColor As Color, headerText As String, detailsText As String)
        dbValidator.SetText(headerColor, headerText, detailsText)
    End Sub

    '
    ' Show the validator
    '
    Public Sub ShowValidator()
        dbValidator.Visible = True
    End Sub

    '
    ' Hide the validator
    '
    Public Sub HideValidator()
        dbValidator.Visible = False
    End Sub

    '
    ' Disable changing of connector information
    '
    Public Sub SetConnectAppMode()
        ' LoadDatabase never makes these links visible again or re-enables the list, so this lasts
        ' for the life of the control.
        lnkMDBChangeDBMode.Visible = False
        lnkMDBUseCCTSettings.Visible = False
        lnkMDBChangeDB.Visible = False
        lnkSQLChangeDBMode.Visible = False
        lnkSQLChangeDBServer.Visible = False
        lnkSQLUseCCTSettings.Visible = False
        cboDBList.Enabled = False
    End Sub

    '
    ' Disable change database mode when change mode visible
    '
    Private Sub pnlDBMode_VisibleChanged(sender As Object, e As EventArgs) Handles pnlDBMode.VisibleChanged
        lnkMDBChangeDBMode.Enabled = Not pnlDBMode.Visible
        lnkMDBChangeDB.Enabled = Not pnlDBMode.Visible
        lnkSQLChangeDBMode.Enabled = Not pnlDBMode.Visible
        ' The Change server link is also set by pnlSQLConnection_VisibleChanged, which ignores
        ' pnlDBMode. Whichever panel changed visibility last decides its state.
        lnkSQLChangeDBServer.Enabled = Not pnlDBMode.Visible AndAlso Not pnlSQLConnection.Visible
    End Sub

    '
    ' Change the database mode
    '
    Private Sub btnChangeDBModeApply_Click(sender As Object, e As EventArgs) Handles btnChangeDBModeApply.Click
        ' Save the new database mode
        settings.DatabaseMode = DatabaseMode
        ' This is cleared before the event, so handlers see no database while the form reloads
        ' under the new mode.
        contentDB = Nothing

        ' Raise the event that the content database has changed
        RaiseEvent ContentDBChanged(Me, New EventArgs())

        ' Reload the form
        LoadDatabase()
    End Sub

    '
    ' Cancel the database mode change
    '
    Private Sub btnChangeDBModeCancel_Click(sender As Object, e As EventArgs) Handles btnChangeDBModeCancel.Click
        pnlDBMode.Visible = False
        ' This restores the visibility captured when the mode panel opened. The display collapses
        ' only if neither panel was showing.
        pnlSQLConnection.Visible = changeModeSQLConnectionWasVisible
        dbValidator.Visible = changeModeValidatorWasVisible
        If Not changeModeSQLConnectionWasVisible AndAlso Not changeModeValidatorWasVisible Then
            ' No other components are visible, signal the display is to collapse
            RaiseEvent HideExpandedDisplay(Me, New EventArgs())
        End If
    End Sub

    '
    ' Change the MDB database
    '
    Private Sub lnkMDBChangeDB_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkMDBChangeDB.LinkClicked
        '
        ' Show the file open dialog - when closed, the content database is reloaded
        '
        If ofd.ShowDialog(Me) = DialogResult.OK Then
            ' Raise the content database changed event
            contentDB = Nothing
            ' This is announced before the new file is loaded, so listeners drop the old database
            ' even if the new one fails validation.
            RaiseEvent ContentDBChanged(Me, New EventArgs())

            ' Save the database connection
            settings.MDBFilename = ofd.FileName
            LoadDatabase()
        End If
    End Sub

    '
    ' Change the SQL server / connector
    '
    Private Sub lnkSQLChangeDBServer_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSQLChangeDBServer.LinkClicked
        '
        ' Show the change server information
        '
        changeServerSQLConnectionWasVisible = pnlSQLConnection.Visible
        changeServerValidatorWasVisible = dbValidator.Visible
        ' The text boxes are reloaded from saved settings, which discards edits left from an
        ' earlier cancelled change.
        txtSQLDataSource.Text = settings.SQLDataSource
        txtSQLConnectorCatalog.Text = settings.SQLConnectorCatalog
        txtSQLConnectorUserID.Text = settings.SQLConnectorUserID
        txtSQLConnectorPassword.Text = settings.SQLConnectorPassword
        btnValidateConnector.Enabled = CanValidateConnector
        pnlSQLConnection.Visible = True
        dbValidator.Visible = False
        RaiseEvent ShowExpandedDisplay(Me, New EventArgs)
        ' Focus is only attempted once the control can take it; the host may not have expanded the
        ' display yet.
        If txtSQLDataSource.CanFocus Then txtSQLDataSource.Focus()
    End Sub

    '
    ' Change the database mode
    '
    Private Sub ChangeDBMode_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSQLChangeDBMode.LinkClicked, lnkMDBChangeDBMode.LinkClicked

        '
        ' Show the mode change controls
        '
        changeModeSQLConnectionWasVisible = pnlSQLConnection.Visible
        ' These visibility snapshots are what btnChangeDBModeCancel_Click restores.
        changeModeValidatorWasVisible = dbValidator.Visible
        pnlSQLConnection.Visible = False
        dbValidator.Visible = False
        pnlDBMode.Visible = True
        RaiseEvent ShowExpandedDisplay(Me, New EventArgs)

    End Sub

    '
    ' Load database settings from CCT values
    '
    Private Sub UseCCTSettings_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSQLUseCCTSettings.LinkClicked, lnkMDBUseCCTSettings.LinkClicked
        ' Clear current user settings
        settings.ClearSettings()
        contentDB = Nothing
        RaiseEvent ContentDBChanged(Me, New EventArgs())

        ' Reload the form, defaulting to CCT settings
        LoadDatabase()
    End Sub


    '
    ' Content database changed
    '
    Private Sub cboDBList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDBList.SelectedIndexChanged
        ' This is set while the list is being rebound, so selection changes made in code do not
        ' trigger validation.
        If ignoreChangeEvents Then Return

        ' Determine if this is an attempt to blank the database
        If cboDBList.SelectedItem Is Nothing Then
            ' This branch is also reached when the accessible database list is empty.
            lblDBTitle.Text = "[no database]"
            dbValidator.SetText(dbValidator.ColorInformation, "No database selected", "Select a database to continue.")
            dbValidator.Visible = True
            contentDB = Nothing
            RaiseEvent ShowExpandedDisplay(Me, New EventArgs())
            RaiseEvent ContentDBChanged(Me, New EventArgs())

        Else

            ' Get the new database
            Dim db As SQLContentDatabase = CType(cboDBList.SelectedItem, SQLContentDatabase)

            ' Load the database page
            lblDBTitle.Text = db.Title
            ' On failure the validator stays visible and the display stays expanded. contentDB and
            ' settings are left untouched.
            dbValidator.ClearDisplay()
            dbValidator.Visible = True
            RaiseEvent ShowExpandedDisplay(Me, New EventArgs())

            ' Validate the content database
            If dbValidator.ValidateContent(db) Then
                ' Save the new content database
                contentDB = db
                ' Remembering the catalog lets the next LoadDatabase reselect it in the list.
                settings.SQLDataCatalog = db.ContentCatalog

                ' Hide the database status information
                dbValidator.Visible = False
                RaiseEvent ContentDBChanged(Me, New EventArgs())
                RaiseEvent HideExpandedDisplay(Me, New EventArgs())
            End If
        End If
    End Sub

    '
    ' Disable change server option when change server visible
    '
    Private Sub pnlSQLConnection_VisibleChanged(sender As Object, e As EventArgs) Handles pnlSQLConnection.VisibleChanged
        lnkSQLChangeDBServer.Enabled = Not pnlSQLConnection.Visible
    End Sub

    '
    ' Enable or disable the connection change button
    '
    Private Sub SQLConnectionDetails_TextChanged(sender As Object, e As EventArgs) Handles txtSQLDataSource.TextChanged, txtSQLConnectorCatalog.TextChanged, txtSQLConnectorPassword.TextChanged, txtSQLConnectorUserID.TextChanged
        btnValidateConnector.Enabled = CanValidateConnector
    End Sub

    '
    ' Load SQL database settings from CCT values
    '
    Private Sub lnkSQLLoadCCTValues_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSQLLoadCCTValues.LinkClicked

        ' Use the CCT values instead of user values
        settings.AlwaysUseCCTSettings = True

        ' Copy CCT settings to the display
        txtSQLDataSource.Text = settings.SQLDataSource
        ' While AlwaysUseCCTSettings is True these getters return the CCT values. Only the text
        ' boxes change here; nothing is written to settings until the connector validates.
        txtSQLConnectorCatalog.Text = settings.SQLConnectorCatalog
        txtSQLConnectorUserID.Text = settings.SQLConnectorUserID
        txtSQLConnectorPassword.Text = settings.SQLConnectorPassword
        btnValidateConnector.Enabled = CanValidateConnector

        ' Restore the settings to use user values
        settings.AlwaysUseCCTSettings = False

    End Sub

    '
    ' Validate the connector
    '
    Private Sub btnValidateConnector_Click(sender As Object, e As EventArgs) Handles btnValidateConnector.Click
        '
        ' Validate the connector
        '
        dbValidator.ClearDisplay()
        dbValidator.Visible = True
        ' This is built from the text boxes, so unsaved edits are the ones tested. Settings are
        ' written only after the connector validates.
        Dim dbConnection As New Impression.DB.SQLConnectorDatabase(txtSQLDataSource.Text, txtSQLConnectorCatalog.Text, txtSQLConnectorUserID.Text, txtSQLConnectorPassword.Text)
        If dbValidator.ValidateConnector(dbConnection) Then
            ' The connector was valid. Save the values.
            settings.SQLDataSource = txtSQLDataSource.Text
            settings.SQLConnectorCatalog = txtSQLConnectorCatalog.Text
            settings.SQLConnectorUserID = txtSQLConnectorUserID.Text
            settings.SQLConnectorPassword = txtSQLConnectorPassword.Text

            ' Raise the content database changed event
            contentDB = Nothing
            ' This is cleared and announced before the list loads, so listeners see no database
            ' until a catalog validates.
            RaiseEvent ContentDBChanged(Me, New EventArgs())

            '
            ' Load the database list and select the current database
            '
            Dim dbList As ReadOnlyCollection(Of Impression.DB.SQLContentDatabase) = dbConnection.GetAccessibleContentDatabases()

            ' As in LoadDatabase, the handler is muted while the list is bound and the saved
            ' catalog is reselected, then run once explicitly.
            ignoreChangeEvents = True
            cboDBList.DataSource = dbList
            cboDBList.DisplayMember = "Title"
            For Each db As Impression.DB.SQLContentDatabase In dbList
                If db.ContentCatalog.ToLower() = settings.SQLDataCatalog.ToLower() Then
                    cboDBList.SelectedItem = db
                    Exit For
                End If
            Next
            If cboDBList.SelectedIndex < 0 AndAlso cboDBList.Items.Count > 0 Then
                cboDBList.SelectedIndex = 0
            End If
            ignoreChangeEvents = False

            ' Hide the SQL Connection controls
            pnlSQLConnection.Visible = False
            ' The connection panel is hidden first, so if content validation succeeds the expanded
            ' display has nothing left to show and can collapse.
            cboDBList_SelectedIndexChanged(Nothing, Nothing)
        End If
    End Sub

    '
    ' Cancelled connection change
    '
    Private Sub btnChangeConnectionCancel_Click(sender As Object, e As EventArgs) Handles btnChangeConnectionCancel.Click

        '
        ' Reset the screen
        '
        pnlSQLConnection.Visible = changeServerSQLConnectionWasVisible
        ' This restores the visibility captured by lnkSQLChangeDBServer_LinkClicked. The text
        ' boxes keep any edits, but settings are unchanged.
        dbValidator.Visible = changeServerValidatorWasVisible
        If Not changeServerSQLConnectionWasVisible AndAlso Not changeServerValidatorWasVisible Then
            ' No other components are visible, signal the display is to collapse
            RaiseEvent HideExpandedDisplay(Me, New EventArgs())
        End If
    End Sub
End Class
