''' <summary>
''' Edits the in-memory packaging profiles in modMain.PackagingProfiles and writes them to
''' modMain.ContentDB on request. One form switches among three docked panels: the profile list, a
''' shared create/copy/rename panel whose action is kept in ccrPanelType, and a field editor for the
''' selected profile. Each Show...Panel method hides the other panels and resets AcceptButton and
''' CancelButton. The Enabled state of two buttons tracks unsaved work: btnEditProfileApply means
''' editor fields not yet written to the profile, and btnSaveChanges means the collection has
''' changes not yet saved. FormClosing and the editor's return button both read these flags, and
''' RefreshProfileList rebinds the list after each change to the collection.
''' </summary>
Public Class frmProfileEditor

    ''' <summary>
    ''' Set only while RefreshProfileList replaces the list's DataSource, so the
    ''' SelectedIndexChanged events raised during rebinding do not update the command links against
    ''' a half-built list.
    ''' </summary>
    Private suppressProfileListChange As Boolean = False

    ''' <summary>
    ''' Wraps the list selection, so every handler reads and changes the profile the user has
    ''' highlighted. It returns Nothing when no item is selected.
    ''' </summary>
    Public Property SelectedProfile() As PackagingProfile
        Get
            Return lstProfiles.SelectedItem
        End Get
        Set(ByVal value As PackagingProfile)
            lstProfiles.SelectedItem = value
        End Set
    End Property

    Public Sub InitializeDisplay()
        RefreshProfileList()
        ShowProfileListPanel()
    End Sub

    ''' <summary>
    ''' Rebinds the list to a fresh array snapshot of the collection, so additions, removals and
    ''' renames show up, and then restores a sensible selection.
    ''' </summary>
    Private Sub RefreshProfileList()
        ' The old index and item must be read before rebinding, because assigning DataSource
        ' resets the selection.
        Dim selIndex As Integer = lstProfiles.SelectedIndex
        Dim selProfile As PackagingProfile = SelectedProfile
        suppressProfileListChange = True
        ' Binds to a copy from ToArray, so later changes to the collection do not appear until
        ' this method runs again.
        lstProfiles.DataSource = modMain.PackagingProfiles.ToArray
        lstProfiles.DisplayMember = "Name"
        suppressProfileListChange = False

        ' Selection rules: with nothing selected before, pick the first entry. If the old
        ' profile's name still exists, reselect it. If the list shrank past the old index, pick
        ' the last entry. Otherwise pick the first. For example, deleting the entry at index 3 of
        ' 4 leaves 3 items, so 3 <= 3 selects index 2.
        If selProfile Is Nothing Then
            lstProfiles.SelectedIndex = 0
        ElseIf modMain.PackagingProfiles.Contains(selProfile.Name) Then
            lstProfiles.SelectedItem = selProfile
        ElseIf lstProfiles.Items.Count <= selIndex Then
            lstProfiles.SelectedIndex = lstProfiles.Items.Count - 1
        ElseIf lstProfiles.Items.Count > 0 Then
            lstProfiles.SelectedIndex = 0
        End If

        ' Called explicitly because the selection changes made above may not raise
        ' SelectedIndexChanged, for example when the index stays the same.
        UpdateCommandLinks()
    End Sub

    ''' <summary>
    ''' Before closing, offers to save when either dirty flag is set. Yes applies any pending editor
    ''' fields first so they are included in the save. No clears both flags and reloads the
    ''' collection from ContentDB, which discards the in-memory changes. Cancel keeps the form open.
    ''' </summary>
    Private Sub frmProfileEditor_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If btnSaveChanges.Enabled OrElse btnEditProfileApply.Enabled Then
            ' Button3, which is Cancel, is the default, so pressing Enter at this prompt neither
            ' saves nor discards.
            Select Case MessageBox.Show("Changes have been made but not saved.  Save changes?", "Save Profile Changes", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)
                Case DialogResult.Yes
                    If btnEditProfileApply.Enabled Then
                        btnEditProfileApply_Click(Nothing, Nothing)
                    End If
                    btnSaveChanges_Click(Nothing, Nothing)
                Case DialogResult.No
                    btnEditProfileApply.Enabled = False
                    btnSaveChanges.Enabled = False
                    modMain.PackagingProfiles.Load(modMain.ContentDB)
                Case DialogResult.Cancel
                    e.Cancel = True
            End Select
        End If
        ' The shared text viewer is closed only when this form owns it and the close was not
        ' cancelled, so a viewer opened by another owner is left alone.
        If e.Cancel = False AndAlso frmTextViewer.Owner Is Me Then
            frmTextViewer.Close()
        End If
    End Sub
    ''' <summary>
    ''' Escape maps to btnClose here, so pressing Escape on the list closes the form through the
    ''' unsaved-changes check in FormClosing.
    ''' </summary>
    Private Sub ShowProfileListPanel()
        Me.AcceptButton = Nothing
        Me.CancelButton = btnClose
        pnlCreateCopyRename.Visible = False
        pnlEditProfile.Visible = False
        pnlProfileList.Dock = DockStyle.Fill
        pnlProfileList.Visible = True
    End Sub
    ''' <summary>
    ''' The first list entry is treated as the fixed profile: it can be copied and viewed, but not
    ''' renamed, deleted or exported. Create and import need no selection. lnkEditProfile is set in
    ''' SelectedIndexChanged rather than here.
    ''' </summary>
    Private Sub UpdateCommandLinks()
        lnkCreateProfile.Enabled = True
        lnkCopyProfile.Enabled = lstProfiles.SelectedIndex > -1
        lnkRenameProfile.Enabled = lstProfiles.SelectedIndex > 0
        lnkDeleteProfile.Enabled = lstProfiles.SelectedIndex > 0
        lnkImportProfile.Enabled = True
        lnkExportProfile.Enabled = lstProfiles.SelectedIndex > 0
        lnkViewProfileXML.Enabled = lstProfiles.SelectedIndex > -1
    End Sub
    Private Sub pnlProfileList_VisibleChanged(sender As Object, e As System.EventArgs) Handles pnlProfileList.VisibleChanged
        If pnlProfileList.Visible Then
            lstProfiles.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Double-clicking an entry opens the editor for it, the same as the Edit link.
    ''' </summary>
    Private Sub lstProfiles_DoubleClick(sender As Object, e As System.EventArgs) Handles lstProfiles.DoubleClick
        If lstProfiles.SelectedIndex > -1 Then
            lnkEditProfile_LinkClicked(Nothing, Nothing)
        End If
    End Sub
    Private Sub lstProfiles_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles lstProfiles.SelectedIndexChanged
        ' Skips the update while RefreshProfileList is rebinding the list.
        If suppressProfileListChange = True Then Exit Sub

        UpdateCommandLinks()
        ' Editing is allowed for any selected entry, including the first one.
        lnkEditProfile.Enabled = lstProfiles.SelectedIndex > -1
    End Sub
    Private Sub btnClose_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Writes the whole collection to ContentDB. Clearing the flag marks the collection as matching
    ''' the saved copy, so FormClosing will not prompt again.
    ''' </summary>
    Private Sub btnSaveChanges_Click(sender As System.Object, e As System.EventArgs) Handles btnSaveChanges.Click
        PackagingProfiles.Save(ContentDB)
        btnSaveChanges.Enabled = False
    End Sub
    Private Sub lnkEditProfile_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkEditProfile.LinkClicked
        ShowEditProfilePanel()
    End Sub
    Private Sub lnkCreateProfile_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkCreateProfile.LinkClicked
        ShowCreateCopyRenamePanel(CreateCopyRenameProfilePanelTypes.CreateNew)
    End Sub
    Private Sub lnkCopyProfile_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkCopyProfile.LinkClicked
        ShowCreateCopyRenamePanel(CreateCopyRenameProfilePanelTypes.CopyExisting)
    End Sub
    Private Sub lnkRenameProfile_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkRenameProfile.LinkClicked
        ShowCreateCopyRenamePanel(CreateCopyRenameProfilePanelTypes.RenameExisting)
    End Sub
    ''' <summary>
    ''' Removes the selected profile from the collection only. Nothing reaches ContentDB until Save,
    ''' so it can still be undone by choosing No on close. The explicit SelectedIndexChanged call
    ''' refreshes lnkEditProfile for the new selection after the rebind.
    ''' </summary>
    Private Sub lnkDeleteProfile_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkDeleteProfile.LinkClicked
        PackagingProfiles.Remove(lstProfiles.SelectedItem)
        RefreshProfileList()
        lstProfiles_SelectedIndexChanged(Nothing, Nothing)
        lstProfiles.Focus()
        btnSaveChanges.Enabled = True
    End Sub
    ''' <summary>
    ''' Imports one profile from a file. The XML is validated first, then parsed, and then the
    ''' profile's name is adjusted so it cannot collide with the default profile name or an existing
    ''' profile.
    ''' </summary>
    Private Sub lnkImportProfile_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkImportProfile.LinkClicked
        Dim result As DialogResult = cdlOpen.ShowDialog(Me)
        If result = DialogResult.OK Then
            Dim errors As String = ""
            Dim newProfile As PackagingProfile
            Dim existingProfile As PackagingProfile
            lstProfiles.Focus()
            ' IsValidProfileInfoXML fills errors with the reasons for failure, and they are shown
            ' to the user as they are.
            If Not PackagingProfile.IsValidProfileInfoXML(cdlOpen.FileName, errors) Then
                MessageBox.Show("Unable to import file." & vbLf & vbLf & errors, _
                                "Cannot import profile", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            newProfile = PackagingProfile.FromProfileXMLFile(cdlOpen.FileName)
            If newProfile Is Nothing Then
                MessageBox.Show("Unable to import file." & vbLf & vbLf & "FromXMLFile() returned nothing.",
                                "Cannot import profile", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            ' An empty name or "(default)" is replaced, so an import cannot take the default
            ' profile's name.
            If newProfile.Name = "" Then newProfile.Name = "Imported profile"
            If newProfile.Name = PackagingProfile.DEFAULT_NAME Then newProfile.Name = "Imported profile"
            ' On a name clash, Yes overwrites the existing profile, No adds the import under a
            ' generated name, and Cancel (the default button) stops the import.
            If PackagingProfiles.Contains(newProfile.Name) Then
                Dim response As DialogResult = _
                    MessageBox.Show("The profile name '" & newProfile.Name & "' already exists in this database." & _
                                    "Do you wish to overwrite the existing profile?" & vbLf & vbLf & _
                                    "Choose YES to overwrite the existing profile.  Choose NO to add the" & vbLf & _
                                    "profile with a new name.  Choose CANCEL to stop import.", _
                                    "Profile name exists", MessageBoxButtons.YesNoCancel, _
                                    MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)
                Select Case response
                    Case DialogResult.Cancel
                        Exit Sub
                    Case DialogResult.Yes
                        ' Overwriting copies the imported settings into the existing object
                        ' instead of replacing it, so the list entry and any other references to
                        ' that profile stay valid.
                        existingProfile = PackagingProfiles.Item(newProfile.Name)
                        existingProfile.CopyFrom(newProfile.PPC)
                        RefreshProfileList()
                        btnSaveChanges.Enabled = True
                        Exit Sub
                    Case DialogResult.No
                        ' NextProfileName appends " - Copy" and numbers it if needed, so importing
                        ' "Lesson" when "Lesson" and "Lesson - Copy" exist gives "Lesson - Copy
                        ' (2)".
                        Dim newName As String = NextProfileName(newProfile.Name)
                        If newName <> newProfile.Name Then
                            newProfile.Name = newName
                            PackagingProfiles.Add(newProfile)
                            RefreshProfileList()
                            lstProfiles.SelectedItem = newProfile
                            btnSaveChanges.Enabled = True
                        Else
                            MessageBox.Show("Unable to generate a unique name." & vbLf & _
                                            "Rename the existing profile and try again.", _
                                            "Profile Name Conflict", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End If
                        Exit Sub
                End Select
            Else
                PackagingProfiles.Add(newProfile)
                RefreshProfileList()
                lstProfiles.SelectedItem = newProfile
                btnSaveChanges.Enabled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' The suggested file name is the profile name passed through modMain.SafeFilename with "_" as
    ''' the replacement, plus the .packageProfile extension. The XML is written only if the user
    ''' confirms the save dialog.
    ''' </summary>
    Private Sub lnkExportProfile_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkExportProfile.LinkClicked
        Dim profile As PackagingProfile = SelectedProfile
        cdlSave.FileName = modMain.SafeFilename(profile.Name, "_") & ".packageProfile"
        Dim result As DialogResult = cdlSave.ShowDialog(Me)
        If result = DialogResult.OK Then
            profile.ToProfileXML.Save(cdlSave.FileName)
        End If
    End Sub
    ''' <summary>
    ''' Reuses the single frmTextViewer instance. When it is already open, only its text and title
    ''' are replaced; otherwise it is shown modelessly with this form as its owner, which
    ''' FormClosing relies on.
    ''' </summary>
    Private Sub lnkViewProfileXML_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkViewProfileXML.LinkClicked
        frmTextViewer.DisplayText = SelectedProfile.ToProfileXML.OuterXml.Trim
        frmTextViewer.Text = SelectedProfile.Name & " - Profile XML"
        If frmTextViewer.Visible = False Then
            frmTextViewer.Show(Me)
        End If
    End Sub
    ''' <summary>
    ''' Builds a profile name not yet in the collection. An empty name becomes "New Profile", and
    ''' any other name gets " - Copy". If that is taken, numbered forms are tried starting at "
    ''' (2)", for example "New Profile (2)" and then "New Profile (3)".
    ''' </summary>
    Private Function NextProfileName(ByVal currentName As String) As String
        If currentName = "" Then
            currentName = "New Profile"
        Else
            currentName &= " - Copy"
        End If
        Dim newName As String = currentName
        ' The counter starts at 1 and is raised before each numbered candidate is built, so the
        ' first numbered name is " (2)". The loop stops once the counter reaches 100.
        Dim iCount As Long = 1
        Do
            If PackagingProfiles.Contains(newName) Then
                iCount += 1
                newName = currentName & " (" & iCount.ToString & ")"
            Else
                Return newName
            End If
        Loop While iCount < 100

        ' When every candidate tried is taken, the base name without a number is returned, even
        ' though it already exists.
        Return currentName
    End Function

#Region "CreateCopyRename panel"
    ''' <summary>
    ''' Selects which action the shared create/copy/rename panel performs. Invalid is only the
    ''' starting value before the panel is first shown.
    ''' </summary>
    Private Enum CreateCopyRenameProfilePanelTypes
        Invalid = -1
        CreateNew = 1
        CopyExisting = 2
        RenameExisting = 3
    End Enum
    ''' <summary>
    ''' Set by ShowCreateCopyRenamePanel and read by the name validation and the Save handler, so
    ''' the panel must be shown through that method before either one runs.
    ''' </summary>
    Private ccrPanelType As CreateCopyRenameProfilePanelTypes = CreateCopyRenameProfilePanelTypes.Invalid
    ''' <summary>
    ''' Prepares the shared panel for one action. Enter triggers Save and Escape triggers Cancel.
    ''' </summary>
    Private Sub ShowCreateCopyRenamePanel(ByVal panelType As CreateCopyRenameProfilePanelTypes)
        ccrPanelType = panelType
        lblCreateCopyRenameProfileError.Text = ""
        Me.AcceptButton = btnCreateCopyRenameProfileSave
        Me.CancelButton = btnCreateCopyRenameProfileCancel
        ' Assigning CancelButton can set that button's DialogResult to Cancel. Resetting both
        ' buttons to None afterwards keeps them from closing the form when it is shown as a
        ' dialog, so they only switch panels.
        btnCreateCopyRenameProfileSave.DialogResult = DialogResult.None
        btnCreateCopyRenameProfileCancel.DialogResult = DialogResult.None

        Select Case panelType
            Case CreateCopyRenameProfilePanelTypes.CreateNew
                lblCreateCopyRenameHeader.Text = "Create a new profile"
                lblCreateCopyRenameProfileName.Text = "Enter the profile name:"
                ' Filling the text box raises TextChanged, which checks the suggested name as soon
                ' as the panel opens.
                txtCreateCopyRenameProfileName.Text = NextProfileName("")
                btnCreateCopyRenameProfileSave.Text = "Create"
            Case CreateCopyRenameProfilePanelTypes.CopyExisting
                lblCreateCopyRenameHeader.Text = "Create a copy of a profile"
                lblCreateCopyRenameProfileName.Text = "Enter the name for the copy of " & SelectedProfile.Name & ":"
                txtCreateCopyRenameProfileName.Text = NextProfileName(SelectedProfile.Name)
                btnCreateCopyRenameProfileSave.Text = "Create"
            Case CreateCopyRenameProfilePanelTypes.RenameExisting
                lblCreateCopyRenameHeader.Text = "Rename the profile"
                lblCreateCopyRenameProfileName.Text = "Enter the new name for " & SelectedProfile.Name & ":"
                ' Rename starts with the current name, which the validation accepts, so Save is
                ' usable until the text is changed to an existing name.
                txtCreateCopyRenameProfileName.Text = SelectedProfile.Name
                btnCreateCopyRenameProfileSave.Text = "Rename"
        End Select

        pnlEditProfile.Visible = False
        pnlProfileList.Visible = False
        pnlCreateCopyRename.Dock = DockStyle.Fill
        pnlCreateCopyRename.Visible = True
    End Sub
    ''' <summary>
    ''' Checks the name on every keystroke and enables Save only for a usable name: it must not be
    ''' empty and must not match an existing profile. When renaming, the profile's own current name
    ''' is also allowed.
    ''' </summary>
    Private Sub txtCreateCopyRenameProfileName_TextChanged(sender As Object, e As EventArgs) Handles txtCreateCopyRenameProfileName.TextChanged
        If txtCreateCopyRenameProfileName.Text = "" Then
            lblCreateCopyRenameProfileError.Text = "Please enter a name for this profile."
            lblCreateCopyRenameProfileError.Visible = True
            btnCreateCopyRenameProfileSave.Enabled = False
        ElseIf ccrPanelType = CreateCopyRenameProfilePanelTypes.RenameExisting Then
            If txtCreateCopyRenameProfileName.Text = SelectedProfile.Name Then
                btnCreateCopyRenameProfileSave.Enabled = True
            ElseIf PackagingProfiles.Contains(txtCreateCopyRenameProfileName.Text) Then
                lblCreateCopyRenameProfileError.Text = "A profile with this name already exists.  Please choose a different name."
                btnCreateCopyRenameProfileSave.Enabled = False
            Else
                lblCreateCopyRenameProfileError.Text = ""
                btnCreateCopyRenameProfileSave.Enabled = True
            End If
        Else
            If PackagingProfiles.Contains(txtCreateCopyRenameProfileName.Text) Then
                lblCreateCopyRenameProfileError.Text = "A profile with this name already exists.  Please choose a different name."
                btnCreateCopyRenameProfileSave.Enabled = False
            Else
                lblCreateCopyRenameProfileError.Text = ""
                btnCreateCopyRenameProfileSave.Enabled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Carries out the chosen action with the typed name, marks the collection as changed, and
    ''' returns to the list. Validation has already rejected empty and duplicate names.
    ''' </summary>
    Private Sub btnCreateCopyRenameProfileSave_Click(sender As Object, e As EventArgs) Handles btnCreateCopyRenameProfileSave.Click
        ' The new profile built from the typed name is used only for Create, because Copy replaces
        ' it with a clone.
        Dim newPP As New PackagingProfile(New Impression.Persistence.ChildElement(txtCreateCopyRenameProfileName.Text, ""), False)
        Select Case ccrPanelType
            Case CreateCopyRenameProfilePanelTypes.CreateNew
                PackagingProfiles.Add(newPP)
                RefreshProfileList()
                lstProfiles.SelectedItem = newPP
            Case CreateCopyRenameProfilePanelTypes.CopyExisting
                ' The copy is taken from SelectedProfile before Add and RefreshProfileList change
                ' the selection.
                newPP = SelectedProfile.Clone(txtCreateCopyRenameProfileName.Text)
                PackagingProfiles.Add(newPP)
                RefreshProfileList()
                lstProfiles.SelectedItem = newPP
            Case CreateCopyRenameProfilePanelTypes.RenameExisting
                ' Renaming changes the object in place, and RefreshProfileList rebinds the list so
                ' the new name is shown.
                SelectedProfile.Name = txtCreateCopyRenameProfileName.Text
                RefreshProfileList()
        End Select
        btnSaveChanges.Enabled = True
        ' Returns to the list through the Cancel handler, so both buttons leave the panel the same
        ' way.
        btnCreateCopyRenameProfileCancel_Click(Nothing, Nothing)
    End Sub
    Private Sub btnCreateCopyRenameProfileCancel_Click(sender As Object, e As EventArgs) Handles btnCreateCopyRenameProfileCancel.Click
        ShowProfileListPanel()
    End Sub
    Private Sub pnlCreateCopyRename_VisibleChanged(sender As Object, e As EventArgs) Handles pnlCreateCopyRename.VisibleChanged
        If pnlCreateCopyRename.Visible Then txtCreateCopyRenameProfileName.Focus()
    End Sub
#End Region

#Region "EditProfile panel"
    ''' <summary>
    ''' Loads the selected profile's settings into the editor fields. For the first list entry, the
    ''' fields the fixed profile does not use are hidden and set to the fixed values that Apply
    ''' writes for a default profile.
    ''' </summary>
    Private Sub ShowEditProfilePanel()
        lblProfileName.Text = SelectedProfile.Name
        Me.AcceptButton = Nothing
        Me.CancelButton = btnEditProfileReturn
        ' As in the create/copy/rename panel, this keeps the Escape button from setting a form
        ' result, so it only runs its Click handler.
        btnEditProfileReturn.DialogResult = DialogResult.None
        With SelectedProfile
            txtOtherFilesSource.Text = .OtherFilesSource
            txtAdditionalFilesSource.Text = .AdditionalFilesSource
            txtRootPath.Text = .PackageRootPath
            txtData.Text = .DataPath
            txtMedia.Text = .MediaPath
            txtOtherFiles.Text = .OtherFilesPath
            txtAdditionalFiles.Text = .AdditionalFilesPath
            txtLessonFilename.Text = .LessonFilename
            txtManifestTemplate.Text = .ManifestTemplate
            chkDontPackageMedia.Checked = .DontPackageMedia
            txtZipFilename.Text = .ZipFilename
            txtManifestFilename.Text = .ManifestFilename
            ' The flag values are kept as integer text in labels while editing. Apply and the
            ' options dialog convert that text back to numbers.
            lblOptimizeFlags.Text = CType(.OptimizeFlags, Integer).ToString
            lblOutputFlags.Text = CType(.LessonXMLOutputFlags, Integer).ToString
            chkIsUnifiedManifest.Checked = (.ManifestType = ManifestTypes.unified)
            txtMediaSourcePath.Text = .MediaSourcePath
        End With
        If lstProfiles.SelectedIndex = 0 Then
            lblAdditionalFilesSource.Visible = False
            lnkBrowseAdditionalFilesSource.Visible = False
            txtAdditionalFilesSource.Text = ""
            txtAdditionalFilesSource.Visible = False
            chkDontPackageMedia.Checked = False
            chkDontPackageMedia.Visible = False
            lblAdditionalFiles.Visible = False
            txtAdditionalFiles.Text = ""
            txtAdditionalFiles.Visible = False
            lblZipFilename.Visible = False
            txtZipFilename.Text = ""
            txtZipFilename.Visible = False
            lblManifestFilename.Visible = False
            txtManifestFilename.Text = "imsmanifest.xml"
            txtManifestFilename.Visible = False
            chkIsUnifiedManifest.Checked = False
            chkIsUnifiedManifest.Enabled = False
            chkIsUnifiedManifest.Visible = False
            lblMediaSourcePath.Visible = False
            txtMediaSourcePath.Text = ""
            txtMediaSourcePath.Visible = False
        Else
            lblAdditionalFilesSource.Visible = True
            lnkBrowseAdditionalFilesSource.Visible = True
            txtAdditionalFilesSource.Visible = True
            chkDontPackageMedia.Visible = True
            lblAdditionalFiles.Visible = True
            txtAdditionalFiles.Visible = True
            lblZipFilename.Visible = True
            txtZipFilename.Visible = True
            lblManifestFilename.Visible = True
            txtManifestFilename.Visible = True
            chkIsUnifiedManifest.Enabled = True
            chkIsUnifiedManifest.Visible = True
            lblMediaSourcePath.Visible = True
            txtMediaSourcePath.Visible = True
        End If
        pnlCreateCopyRename.Visible = False
        pnlProfileList.Visible = False
        ' Loading the fields above raised the change handlers and enabled Apply. Disabling it
        ' after loading means only edits made by the user count as unapplied changes.
        btnEditProfileApply.Enabled = False
        pnlEditProfile.Dock = DockStyle.Fill
        pnlEditProfile.Visible = True
    End Sub
    Private Sub pnlEditProfile_VisibleChanged(sender As Object, e As EventArgs) Handles pnlEditProfile.VisibleChanged
        If pnlEditProfile.Visible Then txtRootPath.Focus()
    End Sub
    Private Sub splitContainerEditProfile_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles splitContainerEditProfile.SplitterMoved
        txtManifestTemplate.Focus()
    End Sub
    ''' <summary>
    ''' Each Browse link opens the folder dialog at the current text. The path is written back only
    ''' on OK, and that raises TextChanged, which enables Apply.
    ''' </summary>
    Private Sub lnkBrowseOtherFilesSource_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkBrowseOtherFilesSource.LinkClicked
        fbd.Description = "Choose the folder containing the other (shell) files to copy to the package."
        fbd.SelectedPath = txtOtherFilesSource.Text
        Dim result As DialogResult = fbd.ShowDialog(Me)
        If result = DialogResult.OK Then txtOtherFilesSource.Text = fbd.SelectedPath
    End Sub
    Private Sub lnkBrowseAdditionalFilesSource_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkBrowseAdditionalFilesSource.LinkClicked
        fbd.Description = "Choose the folder containing the additional files to copy to the package."
        fbd.SelectedPath = txtAdditionalFilesSource.Text
        Dim result As DialogResult = fbd.ShowDialog(Me)
        If result = DialogResult.OK Then txtAdditionalFilesSource.Text = fbd.SelectedPath
    End Sub
    Private Sub lnkBrowseRootPath_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkBrowseRootPath.LinkClicked
        fbd.Description = "Choose the package root folder.  The data, media, and other files folders will be stored in this location."
        fbd.SelectedPath = txtRootPath.Text
        Dim result As DialogResult = fbd.ShowDialog(Me)
        If result = DialogResult.OK Then txtRootPath.Text = fbd.SelectedPath
    End Sub
    ''' <summary>
    ''' The label text sets and receives the flag values in the options dialog. Labels are not wired
    ''' to the change handler, so Apply is enabled here when the dialog returns OK.
    ''' </summary>
    Private Sub lnkLessonXMLOptions_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLessonXMLOptions.LinkClicked
        frmXmlOptions.OptimizeFlags = CType(lblOptimizeFlags.Text, Integer)
        frmXmlOptions.OutputFlags = CType(lblOutputFlags.Text, Integer)
        Dim result As DialogResult = frmXmlOptions.ShowDialog(Me)
        If result = DialogResult.OK Then
            lblOptimizeFlags.Text = frmXmlOptions.OptimizeFlags.ToString
            lblOutputFlags.Text = frmXmlOptions.OutputFlags.ToString
            btnEditProfileApply.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Writes the trimmed editor values into the selected profile in memory. A default profile
    ''' always gets fixed values for the fields its editor hides: a standard manifest named
    ''' imsmanifest.xml, media packaged, and no zip name or media source path. Applying marks the
    ''' collection unsaved.
    ''' </summary>
    Private Sub btnEditProfileApply_Click(sender As Object, e As EventArgs) Handles btnEditProfileApply.Click
        With SelectedProfile
            .OtherFilesSource = txtOtherFilesSource.Text.Trim
            .PackageRootPath = txtRootPath.Text.Trim
            .DataPath = txtData.Text.Trim
            .MediaPath = txtMedia.Text.Trim
            .OtherFilesPath = txtOtherFiles.Text.Trim
            .LessonFilename = txtLessonFilename.Text.Trim
            .ManifestTemplate = txtManifestTemplate.Text.Trim
            .OptimizeFlags = CType(CType(lblOptimizeFlags.Text, Integer), cytaRio.LessonOptimizeFlags)
            .LessonXMLOutputFlags = CType(CType(lblOutputFlags.Text, Integer), cytaRio.XMLOutputFlags)
            If .IsDefaultProfile = False Then
                .AdditionalFilesSource = txtAdditionalFilesSource.Text.Trim
                .AdditionalFilesPath = txtAdditionalFiles.Text.Trim
                .DontPackageMedia = chkDontPackageMedia.Checked
                .ZipFilename = txtZipFilename.Text.Trim
                .ManifestFilename = txtManifestFilename.Text.Trim
                If chkIsUnifiedManifest.Checked Then
                    .ManifestType = ManifestTypes.unified
                Else
                    .ManifestType = ManifestTypes.standard
                End If
                .MediaSourcePath = txtMediaSourcePath.Text.Trim
            Else
                .ManifestType = ManifestTypes.standard
                .DontPackageMedia = False
                .ZipFilename = ""
                .ManifestFilename = "imsmanifest.xml"
                .MediaSourcePath = ""
            End If
        End With
        btnSaveChanges.Enabled = True
        btnEditProfileApply.Enabled = False
    End Sub
    ''' <summary>
    ''' Leaves the editor for the list. With unapplied edits, Yes writes them, No drops them
    ''' (ShowEditProfilePanel reloads the fields from the profile next time), and Cancel, the
    ''' default button, stays in the editor.
    ''' </summary>
    Private Sub btnEditProfileReturn_Click(sender As Object, e As EventArgs) Handles btnEditProfileReturn.Click
        If btnEditProfileApply.Enabled Then
            Select Case MessageBox.Show("Changes have been made, but not applied.  Apply changes before returning to the profile list?", _
                                        "Apply Changes", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)
                Case DialogResult.Yes
                    btnEditProfileApply_Click(Nothing, Nothing)
                Case DialogResult.No
                    btnEditProfileApply.Enabled = False
                Case DialogResult.Cancel
                    Exit Sub
            End Select
        End If
        btnEditProfileApply.Enabled = False
        ShowProfileListPanel()
    End Sub
    ''' <summary>
    ''' Any edit to a profile field enables Apply, which serves as the unapplied-changes flag read
    ''' by the return button and FormClosing.
    ''' </summary>
    Private Sub onProfileEditorContentChanged(sender As Object, e As EventArgs) Handles _
        txtOtherFiles.TextChanged, txtRootPath.TextChanged,
        txtOtherFilesSource.TextChanged, txtAdditionalFilesSource.TextChanged, txtData.TextChanged, txtMedia.TextChanged,
        txtManifestTemplate.TextChanged, txtZipFilename.TextChanged, txtLessonFilename.TextChanged,
        txtAdditionalFiles.TextChanged, chkDontPackageMedia.CheckedChanged, txtManifestFilename.TextChanged,
        chkIsUnifiedManifest.CheckedChanged, txtMediaSourcePath.TextChanged
        btnEditProfileApply.Enabled = True
    End Sub
#End Region

End Class
