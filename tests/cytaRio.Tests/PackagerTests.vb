Imports Impression.Persistence

''' <summary>
''' Packages a project made by the data layer through Packager, as the packaging program (007) and
''' the authoring program (002) call it, and reads what was written.
''' </summary>
Public Class PackagerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets a fresh project, packager and log,
    ''' and Dispose removes the project afterwards.
    ''' </summary>
    Private ReadOnly project As New TestProject()
    Private ReadOnly packager As New Packager()
    ''' <summary>
    ''' The log listens to this packager; the tests read its messages, warnings, errors and end
    ''' events.
    ''' </summary>
    Private ReadOnly log As New PackagerLog(packager)

    Public Sub Dispose() Implements IDisposable.Dispose
        project.Dispose()
    End Sub

    <Fact>
    Public Sub PackageLesson_WritesLessonDataMediaFilesManifestAndZip()
        ' OutPath builds paths below the project's output root; "L1" is the first lesson's package
        ' root.
        Dim root As String = project.OutPath("L1")

        ' The log text is the assert's message, so a failure prints what the packager reported.
        Assert.True(packager.PackageLesson(project.Lesson1ID, project.Course(), project.Db, PackageOptions.Default), log.GetLog())

        ' The lesson data goes to data/<identifier>/lesson.xml inside the package root and reads
        ' back with both storyboards.
        Dim packaged As Lesson = Lesson.FromXml(File.ReadAllText(Path.Combine(root, "data", "L1", "lesson.xml")))
        Assert.Equal("Lesson One", packaged.Title)
        Assert.Equal(2, packaged.Storyboards.Length)
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(Path.Combine(root, "media", "images", "pic1.png")))
        Assert.True(File.Exists(Path.Combine(root, "shell", "css", "site.css")))
        Assert.True(File.Exists(Path.Combine(root, "extra", "readme.txt")))

        Dim manifest As String = File.ReadAllText(Path.Combine(root, "imsmanifest.xml"))
        Assert.Contains("identifier=""C1"" title=""Test Course"" class=""Internal""", manifest)
        Assert.Contains("<item title=""Lesson One"" />", manifest)
        For Each href As String In {"data/L1/lesson.xml", "media/images/pic1.png", "shell/index.html", "shell/css/site.css", "extra/readme.txt"}
            Assert.Contains("href=""" & href & """", manifest)
        Next
        ' No percent sign may remain, so every %NAME% token in the manifest is expected to be
        ' replaced.
        Assert.DoesNotContain("%", manifest)

        Dim entries As List(Of String) = TestProject.ZipEntries(project.OutPath("L1.zip"))
        Assert.Contains("data/L1/lesson.xml", entries)
        Assert.Contains("media/images/pic1.png", entries)
        Assert.Contains("imsmanifest.xml", entries)
        ' Packaging also writes PackagedBy into the lesson's properties in the database.
        Assert.Equal("tester", project.Db.Lessons.GetProperties(project.Lesson1ID).GetString("PackagedBy", ""))
    End Sub

    <Fact>
    Public Sub PackageLesson_WarnsOfMissingMediaInTheLog()
        ' The run still succeeds with an asset missing: missing media counts as one warning for
        ' the lesson and no error.
        Assert.True(packager.PackageLesson(project.Lesson1ID, project.Course(), project.Db, PackageOptions.DontZipResult))

        Assert.Equal(1, log.GetTotalWarningsOf(project.Lesson1ID))
        Assert.Contains("WARNING: 1 media assets missing.", log.GetLogOf(project.Lesson1ID))
        Assert.Equal(0, log.GetTotalErrors())
    End Sub

    <Fact>
    Public Sub PackageCourse_PackagesEachLessonIntoItsOwnRootAndZip()
        Dim course As CourseDescription = project.Course(
            Sub(export)
                export.SetBoolean("CreateLessonJs", True)
                export.SetString("GlossarySource", "%PROJECT_ROOT%\terms.json")
                export.SetString("MetadataTemplate", "<metadata><title>%LESSON_TITLE%</title>%METADATA_KEYWORDS%</metadata>")
            End Sub)

        Assert.True(packager.PackageCourse(course, project.Db, PackageOptions.Default), log.GetLog())

        Assert.True(File.Exists(project.OutPath("L1", "data", "L1", "lesson.xml")))
        Assert.StartsWith("var lessonData = {", File.ReadAllText(project.OutPath("L1", "lesson.js")))
        Assert.True(File.Exists(project.OutPath("L1", "shell", "glossary", "glossary.json")))
        Assert.Contains("href=""shell/glossary/glossary.json""", File.ReadAllText(project.OutPath("L1", "imsmanifest.xml")))
        ' Tabs and line breaks are stripped, so the comparison ignores how the metadata file is
        ' indented. Each keyword comes out as its own element.
        Assert.Contains("<title>Lesson Two</title><keyword><string>L2</string></keyword><keyword><string>packaged</string></keyword>",
                        File.ReadAllText(project.OutPath("L2", "course_metadata.xml")).Replace(vbTab, "").Replace(vbCrLf, "").Replace(vbLf, ""))
        Assert.Equal(New Byte() {4, 5}, File.ReadAllBytes(project.OutPath("L2", "media", "images", "pic2.png")))
        Assert.Contains("<item title=""Lesson Two"" />", File.ReadAllText(project.OutPath("L2", "imsmanifest.xml")))
        Assert.Contains("data/L2/lesson.xml", TestProject.ZipEntries(project.OutPath("L2.zip")))
        ' Each lesson raises its own end event in the log.
        Assert.True(log.HasEndEvent(project.Lesson1ID) AndAlso log.HasEndEvent(project.Lesson2ID))
    End Sub

    <Fact>
    Public Sub PackageUnifiedCourse_WritesOneManifestListingEveryLesson()
        Dim course As CourseDescription = project.Course(
            Sub(export)
                ' RootPath and ZipFilename use %COURSE_IDENTIFIER%, so the unified package lands
                ' under OutPath("C1") and zips to C1.zip.
                export.SetString("RootPath", "%PROJECT_ROOT%\out\%COURSE_IDENTIFIER%")
                export.SetString("ZipFilename", "%COURSE_IDENTIFIER%.zip")
                export.SetString("ManifestTemplate", TestProject.UnifiedManifestTemplate)
            End Sub)

        Assert.True(packager.PackageUnifiedCourse(course, project.Db, PackageOptions.Default), log.GetLog())

        Dim manifest As String = File.ReadAllText(project.OutPath("C1", "imsmanifest.xml"))
        ' The offset of each marker is taken. IndexOf gives -1 for a missing one, which breaks the
        ' ascending order checked next.
        Dim positions As Integer() = {"<item title=""Lesson One"">", "data/L1/lesson.xml", "<item title=""Lesson Two"">", "data/L2/lesson.xml"}.Select(Function(t) manifest.IndexOf(t)).ToArray()
        ' The first marker must be found, and all four must appear in order: each lesson's item
        ' before its data, and lesson one before lesson two.
        Assert.True(positions(0) >= 0 AndAlso positions.SequenceEqual(positions.OrderBy(Function(p) p)), manifest)
        Dim entries As List(Of String) = TestProject.ZipEntries(project.OutPath("C1.zip"))
        Assert.Contains("data/L1/lesson.xml", entries)
        Assert.Contains("media/images/pic2.png", entries)
    End Sub

    <Fact>
    Public Sub Cancel_StopsTheRunBeforeTheManifestAndZip()
        ' Cancel is called from inside the progress event when media copying begins, so the run
        ' must stop before the manifest and the zip.
        AddHandler packager.PackagerProgress,
            Sub(sender, e)
                If e.Message = "Copying media assets" Then packager.Cancel()
            End Sub

        ' A cancelled run returns False, leaves Active False and logs "Packaging cancelled." as
        ' its last message.
        Assert.False(packager.PackageLesson(project.Lesson1ID, project.Course(), project.Db, PackageOptions.Default))

        Assert.True(packager.Cancelled)
        Assert.False(packager.Active)
        Assert.Equal("Packaging cancelled.", log.GetLastMessage())
        Assert.False(File.Exists(project.OutPath("L1", "imsmanifest.xml")))
        Assert.False(File.Exists(project.OutPath("L1.zip")))
    End Sub

    <Fact>
    Public Sub CancelDuringZip_KeepsThePackageFiles()
        ' Setting Cancel at ZipBegin stops the run only once the package files are already
        ' written.
        AddHandler packager.PackagerZipProgress, Sub(sender, e) e.Cancel = (e.EventType = EventTypes.ZipBegin)

        ' Even with DeleteZipSourceFiles, the abandoned zip leaves the manifest in place.
        Assert.False(packager.PackageLesson(project.Lesson1ID, project.Course(), project.Db, PackageOptions.DeleteZipSourceFiles))

        Assert.Equal("Packaging cancelled.", log.GetLastMessage())
        Assert.True(File.Exists(project.OutPath("L1", "imsmanifest.xml")))
    End Sub

    <Fact>
    Public Sub ZipWithDeleteExportFiles_LeavesOnlyTheZip()
        ' The authoring program's options for a zipped lesson.
        Assert.True(packager.PackageLesson(project.Lesson1ID, project.Course(), project.Db,
                                           PackageOptions.CreateZipFile Or PackageOptions.DeleteExportFilesAfterZip), log.GetLog())

        ' DeleteExportFilesAfterZip removes the whole package folder, so its content survives only
        ' in the zip.
        Assert.False(Directory.Exists(project.OutPath("L1")))
        Assert.Contains("imsmanifest.xml", TestProject.ZipEntries(project.OutPath("L1.zip")))
    End Sub

    <Fact>
    Public Sub OmitCreatingFolder_WritesNoZip()
        ' The authoring program's options for a lesson with zip unticked.
        Assert.True(packager.PackageLesson(project.Lesson1ID, project.Course(), project.Db, PackageOptions.OmitCreatingFolder), log.GetLog())

        ' With OmitCreatingFolder the package folder is still written, but no zip is made.
        Assert.True(File.Exists(project.OutPath("L1", "imsmanifest.xml")))
        Assert.False(File.Exists(project.OutPath("L1.zip")))
    End Sub

    <Fact>
    Public Sub ClearRootBeforePackaging_RemovesWhatAnEarlierRunLeft()
        ' This file is left as if from an earlier run. ClearRootBeforePackaging empties the root
        ' first, so the file is gone while the new manifest is present.
        Directory.CreateDirectory(project.OutPath("L1"))
        File.WriteAllText(project.OutPath("L1", "stale.txt"), "old")

        Assert.True(packager.PackageLesson(project.Lesson1ID, project.Course(), project.Db, PackageOptions.ClearRootBeforePackaging Or PackageOptions.DontZipResult), log.GetLog())

        Assert.False(File.Exists(project.OutPath("L1", "stale.txt")))
        Assert.True(File.Exists(project.OutPath("L1", "imsmanifest.xml")))
    End Sub

End Class
