Imports Impression.DB
Imports Impression.Persistence
Imports ImpressionPackager

''' <summary>
''' Each test builds its own properties or temp file, so no state passes between tests. The file
''' tests delete their temp file in Finally even when an assert fails.
''' </summary>
Public Class PackagingProfileTests

    ' Project properties with a default export root and one alternate profile "SCORM".
    Private Shared Function ProjectProperties() As PersistedPropertiesCollection
        ' The default profile's keys sit directly on the export section.
        Dim export As New PersistedPropertiesCollection("export")
        export.SetString("RootPath", "/out/default")
        ' The child element's name becomes the profile's name, "SCORM" in the asserts below.
        Dim scorm As New ChildElement("SCORM", "")
        scorm.SetString("RootPath", "/out/scorm")
        scorm.SetString("ZipFilename", "scorm.zip")
        ' Alternates are child elements gathered under the AlternateProfiles key of the export
        ' section.
        Dim alternates As New ChildElementCollection("AlternateProfiles")
        alternates.Add(scorm)
        export.SetCEC("AlternateProfiles", alternates)
        ' The export section is nested one level down, and the profiles collection is given this
        ' outer collection.
        Dim ppc As New PersistedPropertiesCollection("ProjectProperties")
        ppc.SetPPC("export", export)
        Return ppc
    End Function

    <Fact>
    Public Sub LoadPutsTheDefaultFirstThenTheAlternates()
        ' The expected order is the default, named "(default)", then each alternate in stored
        ' order.
        Dim profiles = New PackagingProfilesCollection(ProjectProperties()).ToArray()

        Assert.Equal({"(default)", "SCORM"}, profiles.Select(Function(p) p.Name).ToArray())
        Assert.True(profiles(0).IsDefaultProfile)
        Assert.Equal("/out/default", profiles(0).PackageRootPath)
        Assert.Equal("scorm.zip", profiles(1).ZipFilename)
    End Sub

    <Fact>
    Public Sub LoadAddsAMissingExportSection()
        Dim ppc As New PersistedPropertiesCollection("ProjectProperties")

        ' The constructor writes into the collection it is given: the missing export section is
        ' added, and a single profile, the default, results.
        Dim profiles As New PackagingProfilesCollection(ppc)

        Assert.NotNull(ppc.GetPPC("export", Nothing))
        Assert.Single(profiles.ToArray())
    End Sub

    <Fact>
    Public Sub SaveStoresTheDefaultsKeysAndTheAlternates()
        Dim ppc = ProjectProperties()
        Dim profiles As New PackagingProfilesCollection(ppc)
        ' Item("") returns the default profile. Item("(default)") does the same in a later test.
        Dim def = profiles.Item("")
        def.PackageRootPath = "/out/changed"
        def.ZipFilename = "kept.zip"
        def.ManifestType = ManifestTypes.unified
        def.ManifestFilename = "unified.xml"
        def.DontPackageMedia = True
        ' Clone copies the default's values as they are now, after the changes above, so "Copy"
        ' reloads with /out/changed.
        profiles.Add(def.Clone("Copy"))

        ' Save writes back into the same collection, and reloading from it checks the round trip.
        profiles.Save(ppc)
        Dim reloaded = New PackagingProfilesCollection(ppc)

        Assert.Equal("/out/changed", reloaded.Item("").PackageRootPath)
        Assert.Equal("kept.zip", reloaded.Item("").ZipFilename)
        Assert.Equal(ManifestTypes.unified, reloaded.Item("").ManifestType)
        Assert.Equal("unified.xml", reloaded.Item("").ManifestFilename)
        Assert.True(reloaded.Item("").DontPackageMedia)
        Assert.Equal("/out/changed", reloaded.Item("Copy").PackageRootPath)
        ' The untouched alternate keeps its own root.
        Assert.Equal("/out/scorm", reloaded.Item("SCORM").PackageRootPath)
    End Sub

    <Fact>
    Public Sub SaveDropsTheAlternatesKeyWhenNoAlternateIsLeft()
        Dim ppc = ProjectProperties()
        Dim profiles As New PackagingProfilesCollection(ppc)

        ' With SCORM removed, only the default remains. Save is expected to drop the
        ' AlternateProfiles key rather than leave it empty.
        profiles.RemoveName("SCORM")
        profiles.Save(ppc)

        Assert.False(ppc.GetPPC("export", Nothing).Contains("AlternateProfiles"))
        Assert.Single(New PackagingProfilesCollection(ppc).ToArray())
    End Sub

    <Fact>
    Public Sub TheDefaultProfileCannotBeAddedOrRemovedAndIsFoundByItsFlag()
        Dim profiles As New PackagingProfilesCollection(ProjectProperties())
        Dim def = profiles.Item("(default)")
        ' A non-default profile may carry the name "(default)". With it, the collection holds
        ' three profiles: default, SCORM and this one.
        profiles.Add(New PackagingProfile(New ChildElement("(default)", ""), False))

        ' Adding the default again throws. Assert.Throws(Of Exception) requires exactly that type,
        ' not a subclass.
        Assert.Throws(Of Exception)(Sub() profiles.Add(def))
        ' Removing the default is expected to do nothing, since the count stays at three
        ' afterwards.
        profiles.Remove(def)

        ' The lookup by "(default)" is expected to return the flagged default, not the added
        ' profile of the same name.
        Assert.True(profiles.Item("(default)").IsDefaultProfile)
        Assert.Same(def, profiles.Item(""))
        Assert.Equal(3, profiles.ToArray().Length)
    End Sub

    <Fact>
    Public Sub CloneOfTheDefaultIsANamedAlternateWithItsValues()
        Dim def = New PackagingProfilesCollection(ProjectProperties()).Item("")

        Dim copy = def.Clone("Copy")

        Assert.False(copy.IsDefaultProfile)
        Assert.Equal("Copy", copy.Name)
        ' The clone is stored as a ChildElement of element type "PackageProfile", the form an
        ' alternate takes.
        Assert.Equal("PackageProfile", DirectCast(copy.PPC, ChildElement).ElementType)
        Assert.Equal("/out/default", copy.PackageRootPath)
    End Sub

    <Fact>
    Public Sub CopyFromLeavesNoKeyTheSourceLacks()
        Dim scorm = New PackagingProfilesCollection(ProjectProperties()).Item("SCORM")
        Dim source As New PersistedPropertiesCollection("source")
        source.SetString("RootPath", "/out/imported")

        ' CopyFrom replaces the profile's keys with the source's. ZipFilename, which the source
        ' lacks, reads back empty instead of keeping scorm.zip.
        scorm.CopyFrom(source)

        Assert.Equal("/out/imported", scorm.PackageRootPath)
        Assert.Equal("", scorm.ZipFilename)
    End Sub

    <Fact>
    Public Sub SavingToTheProjectDatabaseKeepsTheProfilesAndStampsTheChange()
        ' GetTempFileName creates an empty file, which the database constructor and Validate(True)
        ' are expected to make usable.
        Dim file = Path.GetTempFileName()
        Try
            Dim db As New MDBContentDatabase(file, "tester", "machine")
            Assert.True(db.Validate(True))
            Dim profiles As New PackagingProfilesCollection(db)
            profiles.Add(profiles.Item("").Clone("SCORM"))

            profiles.Save(db)

            ' Reopened with the file name only, so the asserts see what was written to disk.
            Dim reopened As New MDBContentDatabase(file)
            Assert.Equal({"(default)", "SCORM"}, New PackagingProfilesCollection(reopened).ToArray().Select(Function(p) p.Name).ToArray())
            ' The change stamp under General/LastModified begins with the user name the database
            ' was first opened with.
            Assert.StartsWith("by tester on ", reopened.Course.GetProjectProperties().GetPPC("General", Nothing).GetString("LastModified", ""))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AnExportedProfileImportsWithItsNameAndValues()
        Dim scorm = New PackagingProfilesCollection(ProjectProperties()).Item("SCORM")
        Dim file = Path.GetTempFileName()
        Try
            ' The exported profile XML is saved to the temp file, then validated and read back.
            scorm.ToProfileXML.Save(file)

            Dim errorMessage As String = ""
            ' errorMessage is passed as the assert's message, so a failure shows why validation
            ' refused the file.
            Assert.True(PackagingProfile.IsValidProfileInfoXML(file, errorMessage), errorMessage)
            Dim imported = PackagingProfile.FromProfileXMLFile(file)
            Assert.Equal("SCORM", imported.Name)
            Assert.Equal("scorm.zip", imported.ZipFilename)
            Assert.Equal("/out/scorm", imported.PackageRootPath)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AProfileFileStartingWithAnXmlDeclarationImports()
        Dim file = Path.GetTempFileName()
        Try
            ' OuterXml carries no declaration, so one is prepended to check that the reader
            ' accepts it.
            IO.File.WriteAllText(file, "<?xml version=""1.0"" encoding=""utf-8""?>" & New PackagingProfilesCollection(ProjectProperties()).Item("SCORM").ToProfileXML.OuterXml)

            Assert.Equal("scorm.zip", PackagingProfile.FromProfileXMLFile(file).ZipFilename)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Theory>
    <InlineData("<profile><p/></profile>", "Root node is not a <packageProfile> element.")>
    <InlineData("<packageProfile name=""x""/>", "Profile properties element not found.")>
    Public Sub AFileThatIsNoProfileIsRefused(xml As String, message As String)
        Dim file = Path.GetTempFileName()
        Try
            IO.File.WriteAllText(file, xml)
            Dim errorMessage As String = ""

            Assert.False(PackagingProfile.IsValidProfileInfoXML(file, errorMessage))
            Assert.Equal(message, errorMessage)
            Assert.Null(PackagingProfile.FromProfileXMLFile(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

End Class
