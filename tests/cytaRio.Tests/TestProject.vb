Imports Impression.DB
Imports Impression.Persistence

''' <summary>
''' A project made through the data layer in a folder of its own: an .mdb project "Test Course"
''' (C1) mapping two lessons, L1 and L2, whose storyboards name media by Windows-style relative
''' paths; media, shell (other) and extra (additional) source folders beside it. The settings are
''' written as a Windows user writes them, with "\".
''' </summary>
Public Class TestProject
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder under the temp path, named with a GUID in "N" form (32 hex
    ''' digits, no hyphens), so two projects never share files.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "cytario-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Db As MDBContentDatabase
    Public ReadOnly Lesson1ID As String
    Public ReadOnly Lesson2ID As String

    ''' <summary>
    ''' The constructor stores this as the export ManifestTemplate setting; its %...% tokens stay as
    ''' written here.
    ''' </summary>
    Public Const ManifestTemplate As String =
        "<manifest identifier=""%COURSE_IDENTIFIER%"" title=""%COURSE_TITLE%"" class=""%COURSE_CLASSIFICATION%"">" &
        "<item title=""%LESSON_TITLE%""/><resource>%LESSON_DATA_LIST%%LESSON_MEDIA_LIST%%OTHER_FILES_LIST%%ADDITIONAL_FILES_LIST%</resource></manifest>"

    ''' <summary>
    ''' The constructor doesn't store this template; per-lesson content sits between
    ''' %BEGIN_EACH_LESSON% and %END_EACH_LESSON%.
    ''' </summary>
    Public Const UnifiedManifestTemplate As String =
        "<manifest title=""%COURSE_TITLE%"">%BEGIN_EACH_LESSON%<item title=""%LESSON_TITLE%"">%LESSON_DATA_LIST%</item>%END_EACH_LESSON%</manifest>"

    Public Sub New()
        ' The two images hold 3 and 2 bytes, so a copy of either can be told apart by its length.
        Directory.CreateDirectory(Path.Combine(Folder, "media", "images"))
        File.WriteAllBytes(Path.Combine(Folder, "media", "images", "pic1.png"), {1, 2, 3})
        File.WriteAllBytes(Path.Combine(Folder, "media", "images", "pic2.png"), {4, 5})
        Directory.CreateDirectory(Path.Combine(Folder, "shell", "css"))
        File.WriteAllText(Path.Combine(Folder, "shell", "index.html"), "<html/>")
        File.WriteAllText(Path.Combine(Folder, "shell", "css", "site.css"), "body{}")
        Directory.CreateDirectory(Path.Combine(Folder, "extra"))
        File.WriteAllText(Path.Combine(Folder, "extra", "readme.txt"), "read me")
        ' terms.json sits at the project root, outside the media, shell and extra folders.
        File.WriteAllText(Path.Combine(Folder, "terms.json"), "{}")

        Dim filename As String = Path.Combine(Folder, "project.mdb")
        ' The database file is created empty, and Validate(True) runs before any properties or
        ' lessons are saved into it.
        File.WriteAllBytes(filename, New Byte() {})
        Db = New MDBContentDatabase(filename, "tester", "machine")
        Db.Validate(True)

        Dim props As New PersistedPropertiesCollection("properties")
        props.SetPPC("general", New PersistedPropertiesCollection("general"))
        props.GetPPC("general").SetString("ProjectRoot", Folder)
        props.SetPPC("media", New PersistedPropertiesCollection("media"))
        ' %PROJECT_ROOT% refers to the ProjectRoot string set just above; the backslash is kept as
        ' written even where the runtime's separator is "/".
        props.GetPPC("media").SetString("MediaPath", "%PROJECT_ROOT%\media")
        Dim export As New PersistedPropertiesCollection("export")
        With export
            ' With %LESSON_IDENTIFIER% in RootPath, lesson L1 resolves to Folder\out\L1 and L2 to
            ' Folder\out\L2.
            .SetString("RootPath", "%PROJECT_ROOT%\out\%LESSON_IDENTIFIER%")
            .SetString("DataPath", "data\%LESSON_IDENTIFIER%")
            .SetString("OtherSource", "%PROJECT_ROOT%\shell")
            .SetString("OtherPath", "shell")
            .SetString("AdditionalSource", "%PROJECT_ROOT%\extra")
            .SetString("AdditionalPath", "extra")
            .SetString("ZipFilename", "%LESSON_IDENTIFIER%.zip")
            .SetString("ManifestTemplate", ManifestTemplate)
        End With
        props.SetPPC("export", export)
        ' Levels are added in the order Public, Internal, Secret; L1 is classed Internal and L2
        ' Public.
        Dim levels As New ChildElementCollection("Levels")
        For Each level As String In {"Public", "Internal", "Secret"}
            levels.Add(New ChildElement(level, "level"))
        Next
        props.SetPPC("Classification", New PersistedPropertiesCollection("Classification"))
        props.GetPPC("Classification").SetCEC("Levels", levels)
        Db.Course.SaveProjectProperties(props)

        Dim course As CourseDescription = Db.Course.GetCourseDescription(True)
        course.Title = "Test Course"
        course.Identifier = "C1"
        Dim lessons As New Dictionary(Of String, Lesson)
        ' L1 gets two storyboards, and the second names images\missing.png, which is never
        ' written; L2 uses "/" instead, so the two separator styles are mixed.
        Lesson1ID = AddLesson(course, lessons, "Lesson One", "L1", "Internal", "images\pic1.png", "images\missing.png")
        Lesson2ID = AddLesson(course, lessons, "Lesson Two", "L2", "Public", "images/pic2.png")
        ' L1 is saved before L2 in both the course map and the dictionary, following the order of
        ' the AddLesson calls.
        Db.Course.SaveEditorChanges(Nothing, course, lessons)
    End Sub

    ''' <summary>
    ''' Makes one storyboard per media path, titled "Page 0", "Page 1" and identified "L1-0",
    ''' "L1-1", appended to the default map in that order; with no paths the lesson has none. The
    ''' LessonID from the description keys the dictionary and is given to the Lesson, tying the two
    ''' together.
    ''' </summary>
    Private Function AddLesson(course As CourseDescription, lessons As Dictionary(Of String, Lesson), title As String, identifier As String, classification As String, ParamArray media As String()) As String
        Dim ld As New LessonDescription(title, identifier, LessonTypes.Lesson)
        ld.Classification = classification
        course.LessonDescriptions.Add(ld)
        course.Map.Append(ld.LessonID)
        Dim lesson As New Lesson(title, identifier, ld.LessonID, Guid.NewGuid().ToString(), True)
        ' For L1 the keywords read "L1;packaged".
        lesson.Properties.SetString("Meta_Keywords", identifier & ";packaged")
        For i As Integer = 0 To media.Length - 1
            Dim sb As New Storyboard With {.Title = "Page " & i, .SBType = "Text", .Identifier = identifier & "-" & i}
            sb.Properties.SetAsset("Graphic", New AssetData(media(i), "picture", "", Nothing))
            lesson.Storyboards.Add(sb)
            lesson.Maps.DefaultMap.Append(sb)
        Next
        lessons.Add(ld.LessonID, lesson)
        Return ld.LessonID
    End Function

    ''' <summary>
    ''' The course as the packaging program assembles it, with optional export settings laid over
    ''' the project's.
    ''' </summary>
    Public Function Course(Optional exportChanges As Action(Of PersistedPropertiesCollection) = Nothing) As CourseDescription
        Dim cd As CourseDescription = Db.Course.GetCourseDescription(True)
        Dim export As PersistedPropertiesCollection = cd.ProjectProperties.GetPPC("export")
        ' exportChanges runs on the export collection before the packager receives it; Nothing
        ' passes the saved settings through unchanged.
        If exportChanges IsNot Nothing Then exportChanges(export)
        Return Packager.CreatePackagerCourseDescription(cd.Title, cd.Identifier, cd.Map, cd.LessonDescriptions, cd.ProjectProperties, Nothing, export, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' OutPath("L1", "data") gives Folder/out/L1/data, the same prefix RootPath uses once its
    ''' tokens are replaced.
    ''' </summary>
    Public Function OutPath(ParamArray parts As String()) As String
        Return Path.Combine({Folder, "out"}.Concat(parts).ToArray())
    End Function

    Public Shared Function ZipEntries(zipFilename As String) As List(Of String)
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(zipFilename)
            ' ToList runs the lazy Select while the archive is still open, before Using disposes
            ' it.
            Return zip.Entries.Select(Function(e) e.FileName).ToList()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Any exception from the delete is ignored, so a folder that can't be removed is left
            ' behind rather than failing the test.
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub

End Class
