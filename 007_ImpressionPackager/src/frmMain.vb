Imports cytaRio
Imports Impression.Persistence

''' <summary>
''' The packager's main window: the content database (DatabaseManager), the profile to package
''' with, and the lessons to package, ticked in the course map. From here the profile editor, the
''' map editor and the tokens are opened, and the ticked lessons are packaged with progress shown
''' in frmProgress.
''' </summary>
Public Class frmMain

    ' Height of the database manager when it shows only the database's title and file or server.
    Private Const COLLAPSED_DATABASE_HEIGHT As Integer = 124

    ' The map, title and identifier made in frmModifyMap; Nothing until the user modifies them.
    Private modifiedMap As CourseMap = Nothing
    Private modifiedTitle As String = ""
    Private modifiedIdentifier As String = ""

    Private ReadOnly Property SelectedProfile() As PackagingProfile
        Get
            Return cboProfiles.SelectedItem
        End Get
    End Property

    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Started by the connect app, the database is the one it names and cannot be changed here.
        If Impression.DB.ConnectInterface.UseConnectSettings Then dbm.SetConnectAppMode()
        ' Loaded once the database manager has laid itself out (its Load comes after the form's).
        dbm.LoadDatabase()
    End Sub

    Private Sub dbm_ShowExpandedDisplay(sender As Object, e As EventArgs) Handles dbm.ShowExpandedDisplay
        pnlPackage.Visible = False
        dbm.Dock = DockStyle.Fill
        dbm.AutoScroll = True
    End Sub

    Private Sub dbm_HideExpandedDisplay(sender As Object, e As EventArgs) Handles dbm.HideExpandedDisplay
        dbm.AutoScroll = False
        dbm.Dock = DockStyle.Top
        dbm.Height = COLLAPSED_DATABASE_HEIGHT
        pnlPackage.Visible = True
    End Sub

    Private Sub dbm_ContentDBChanged(sender As Object, e As EventArgs) Handles dbm.ContentDBChanged
        ContentDB = dbm.ContentDatabase
        modifiedMap = Nothing
        If ContentDB Is Nothing Then
            CurrentCourse = Nothing
            PackagingProfiles = Nothing
        Else
            CurrentCourse = ContentDB.Course.GetCourseDescription()
            PackagingProfiles = New PackagingProfilesCollection(ContentDB)
        End If
        LoadCourseMap()
        RefreshProfiles()
    End Sub

    ''' <summary>
    ''' Shows the modified map if there is one, else the course's, named after the course.
    ''' </summary>
    Private Sub LoadCourseMap()
        Dim map As New CourseMap()
        If modifiedMap IsNot Nothing Then
            map = CType(modifiedMap.Clone, CourseMap)
            map.Name = modifiedTitle
        ElseIf CurrentCourse IsNot Nothing Then
            map = CType(CurrentCourse.Map.Clone, CourseMap)
            map.Name = CurrentCourse.Title
        End If
        cme.LoadMap(map)
    End Sub

    ''' <summary>
    ''' Refills the profile list, keeping the selected profile by name; the default profile is
    ''' selected when that name is gone.
    ''' </summary>
    Private Sub RefreshProfiles()
        Dim name As String = If(SelectedProfile Is Nothing, "", SelectedProfile.Name)
        cboProfiles.DataSource = Nothing
        If PackagingProfiles IsNot Nothing Then
            cboProfiles.DataSource = PackagingProfiles.ToArray
            cboProfiles.DisplayMember = "Name"
            cboProfiles.SelectedItem = If(PackagingProfiles.Item(name), PackagingProfiles.Item(""))
        End If
        lnkProfiles.Enabled = ContentDB IsNot Nothing
        lnkModifyMap.Enabled = ContentDB IsNot Nothing
        lnkTokens.Enabled = ContentDB IsNot Nothing
        btnPackage.Enabled = ContentDB IsNot Nothing
    End Sub

    Private Sub cme_DescriptionRequest(sender As Object, e As Impression.Editors.MapEditors.LessonDescriptionRequestEventArgs) Handles cme.DescriptionRequest
        If CurrentCourse IsNot Nothing Then e.Description = CurrentCourse.LessonDescriptions(e.LessonID)
    End Sub

    Private Sub lnkProfiles_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkProfiles.LinkClicked
        frmProfileEditor.InitializeDisplay()
        frmProfileEditor.ShowDialog(Me)
        RefreshProfiles()
    End Sub

    Private Sub lnkModifyMap_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkModifyMap.LinkClicked
        With frmModifyMap
            ' The map goes in first: setting the title reloads the editor's map under that name.
            .cme.LoadMap(cme.GetMap)
            .txtCourseTitle.Text = If(modifiedMap Is Nothing, CurrentCourse.Title, modifiedTitle)
            .txtCourseIdentifier.Text = If(modifiedMap Is Nothing, CurrentCourse.Identifier, modifiedIdentifier)
            If .ShowDialog(Me) = DialogResult.OK Then
                modifiedMap = .cme.GetMap
                modifiedTitle = .txtCourseTitle.Text
                modifiedIdentifier = .txtCourseIdentifier.Text
                LoadCourseMap()
            End If
        End With
    End Sub

    Private Sub lnkTokens_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkTokens.LinkClicked
        frmTokens.InitializeDisplay(SelectedProfile, cme, modifiedMap, modifiedTitle, modifiedIdentifier)
        frmTokens.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Packages the ticked lessons with the selected profile: one package for the course when the
    ''' profile asks for a unified manifest, else one package a lesson.
    ''' </summary>
    Private Sub btnPackage_Click(sender As Object, e As EventArgs) Handles btnPackage.Click
        Dim profile As PackagingProfile = SelectedProfile
        Dim title As String = If(modifiedMap Is Nothing, CurrentCourse.Title, modifiedTitle)
        Dim identifier As String = If(modifiedMap Is Nothing, CurrentCourse.Identifier, modifiedIdentifier)
        AssembledCourse = Packager.CreatePackagerCourseDescription(title, identifier, cme.GetCheckedMap(False), CurrentCourse.LessonDescriptions, CurrentCourse.ProjectProperties, Nothing, profile.PPC, Nothing, Nothing, profile.MediaSourcePath)

        Dim options As PackageOptions = PackageOptions.Default
        If profile.DontPackageMedia Then options = options Or PackageOptions.DontPackageMedia
        CancelPackaging = False
        frmProgress.Show(Me)
        If profile.ManifestType = ManifestTypes.unified Then
            PackagerObject.PackageUnifiedCourse(AssembledCourse, ContentDB, options)
        Else
            PackagerObject.PackageCourse(AssembledCourse, ContentDB, options)
        End If
    End Sub

End Class
