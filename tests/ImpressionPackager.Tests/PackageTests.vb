Imports ImpressionPackager

''' <summary>
''' Packages from the main window as a user does: the project opened from the saved preference when
''' the window is shown, a lesson ticked, a profile chosen and Package clicked.
''' </summary>
Public Class PackageTests

    <Fact>
    Public Sub AProfileWithAMediaSourcePackagesThatFoldersMedia()
        Dim settings As New DatabaseSettings
        Using project As New TestProject()
            Dim ownMedia As String = Path.Combine(project.Folder, "profile media")
            Directory.CreateDirectory(Path.Combine(ownMedia, "images"))
            File.WriteAllBytes(Path.Combine(ownMedia, "images", "pic2.png"), {9})
            Dim profiles As New PackagingProfilesCollection(project.Db)
            Dim own As PackagingProfile = profiles.Item("").Clone("Own media")
            own.MediaSourcePath = ownMedia
            profiles.Add(own)
            profiles.Save(project.Db)
            settings.DatabaseMode = DatabaseSettings.DatabaseModes.mdb
            settings.MDBFilename = project.Db.Filename
            Try
                Using main As New frmMain
                    main.Show()
                    Application.DoEvents()
                    main.cme.CheckItemAndChildren(project.Lesson2ID, False)
                    main.cboProfiles.SelectedItem = PackagingProfiles.Item("Own media")

                    main.btnPackage.PerformClick()

                    ' The progress window too, which Mono leaves open when its owner closes.
                    For Each form As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                        form.Close()
                    Next
                End Using
            Finally
                settings.ClearSettings()
            End Try

            Assert.Equal(New Byte() {9}, File.ReadAllBytes(project.OutPath("L2", "media", "images", "pic2.png")))
        End Using
    End Sub

End Class
