' Builds a table of %NAME% tokens for one lesson of a course and expands those tokens in path,
' file name, web reference, manifest and metadata text. The constructors gather the project
' properties and the database location, then Initialize fills the table in a fixed order: core and
' project-root tokens, lesson hierarchy tokens, media paths, export package paths, the course
' classification and lastly lesson metadata. The media and export steps expand their own settings
' through DetokenizePath, so they can only use tokens stored before them. Each of those steps
' stores a value twice: raw first, so sibling settings can refer to it, then expanded. After
' construction the Detokenize methods read the table, differing only in how each value is
' transformed before substitution, while the shared classification helpers depend only on their
' arguments.
Imports Impression.Persistence
Imports Impression.DB

Public Class Detokenizer
  Protected _lessonID As String = String.Empty
  ''' <summary>
  ''' Stays Nothing when the five-argument constructor is used, leaving InitializeMetadataTokens
  ''' with no lesson to read.
  ''' </summary>
  Protected _contentDB As ContentDatabase = Nothing
  ''' <summary>
  ''' Maps each token name, delimiters included, to its value; because every name ends with %, a
  ''' shorter name such as %DATABASE_TITLE% never matches inside %DATABASE_TITLE_PATH%.
  ''' </summary>
  Protected _tokens As PersistedPropertiesCollection = New PersistedPropertiesCollection("tokens")
#Region "Constructor"
  ''' <summary>
  ''' Uses the course's own project properties when present, otherwise the ones reported by the
  ''' database's course.
  ''' </summary>
  Public Sub New(lessonID As String, course As CourseDescription, contentDB As ContentDatabase)
    MyBase.New()

    _lessonID = lessonID
    _contentDB = contentDB

    Dim projectProps As PersistedPropertiesCollection = course.ProjectProperties
    If projectProps Is Nothing Then
      projectProps = contentDB.Course.GetProjectProperties()
    End If

    Dim mdbDirectory As String = ""
    Dim catalog As String = ""
    Dim title As String = contentDB.Title
    ' Only an MDB database supplies a directory and only a SQL database a catalog; any other
    ' database type leaves both tokens empty.
    If TypeOf contentDB Is MDBContentDatabase Then
      mdbDirectory = CType(contentDB, MDBContentDatabase).DirectoryName
    ElseIf TypeOf contentDB Is SQLContentDatabase Then
      catalog = CType(contentDB, SQLContentDatabase).ContentCatalog
    End If
    Initialize(lessonID, course, projectProps, mdbDirectory, catalog, title)
  End Sub
  ''' <summary>
  ''' Takes the database location as plain strings, so no lesson is loaded and every metadata token
  ''' ends up empty; course.ProjectProperties is used as given, with no fallback lookup.
  ''' </summary>
  Public Sub New(lessonID As String, course As CourseDescription, mdbPath As String, sqlCatalog As String, dbTitle As String)
    MyBase.New()

    _lessonID = lessonID
    _contentDB = Nothing
    Initialize(lessonID, course, course.ProjectProperties, mdbPath, sqlCatalog, dbTitle)
  End Sub
  ''' <summary>
  ''' Order matters: each later step expands its settings with the tokens stored by earlier ones, so
  ''' moving a call changes which tokens a setting can use. Missing property groups come back as
  ''' empty collections, so their settings take their defaults.
  ''' </summary>
  Protected Overloads Sub Initialize(lessonID As String, course As CourseDescription, projectProperties As PersistedPropertiesCollection, mdbPath As String, sqlCatalog As String, dbTitle As String)
    ' ProjectRoot becomes an empty string when the general group or its key is absent.
    Dim projectRoot As String = projectProperties.GetPPC("general", New PersistedPropertiesCollection("properties")).GetString("ProjectRoot", "")
    InitializeCoreTokens(projectRoot, mdbPath, sqlCatalog, dbTitle, course)
    InitializeLessonTokens(lessonID, course)
    InitializeMediaTokens(projectProperties.GetPPC("media", New PersistedPropertiesCollection("properties")))
    InitializeExportTokens(projectProperties.GetPPC("export", New PersistedPropertiesCollection("properties")))
    InitializeCourseClassificationToken(course, projectProperties)
    ' Without a database (the five-argument constructor) or a lesson (a blank id names the content
    ' database itself) the metadata tokens are empty.
    InitializeMetadataTokens(If(_contentDB Is Nothing OrElse lessonID = "", Nothing, _contentDB.Lessons.GetLesson(lessonID)))
  End Sub
#End Region
#Region "Properties of the Detokenizer"
  Public ReadOnly Property LessonID As String
    Get
      Return _lessonID
    End Get
  End Property
  Public ReadOnly Property ContentDB As ContentDatabase
    Get
      Return _contentDB
    End Get
  End Property
  Public ReadOnly Property Tokens As PersistedPropertiesCollection
    Get
      Return _tokens
    End Get
  End Property
  ''' <summary>
  ''' These three wrappers expand first and then clean the whole result, so text produced by token
  ''' values is cleaned along with the literal text around it.
  ''' </summary>
  Public Function DetokenizePath(source As String) As String
    Return SafePathname(DetokenizeString(source))
  End Function
  Public Function DetokenizeFilename(source As String) As String
    Return SafeFilename(DetokenizeString(source))
  End Function
  Public Function DetokenizeWebReference(source As String) As String
    Return WebifyPath(DetokenizeString(source))
  End Function
  ''' <summary>
  ''' Makes one pass over the token names, replacing every occurrence of each with its stored value.
  ''' A value that itself holds a token name is expanded only if that token is visited later in
  ''' PropertyNames. Empty input is returned at once.
  ''' </summary>
  Public Function DetokenizeString(source As String) As String
    If source = "" Then
      Return source
    End If

    For Each token As String In Tokens.PropertyNames
      source = Replace(source, token, Tokens.GetString(token, ""), True)
    Next token

    ' One fresh GUID per call in the hyphenated D format; every %NEW_GUID% in the same source gets
    ' the same value, and the next call gets a different one.
    source = Replace(source, "%NEW_GUID%", Guid.NewGuid.ToString("D"), True)

    Return source
  End Function
  ''' <summary>
  ''' Same pass as DetokenizeString, except that values of tokens whose names contain _PATH% or
  ''' _FILENAME% go through WebifyPath first. Both branches do the same thing, and a name such as
  ''' %LESSON_TITLE_PATH_FILENAME% is caught by the second one.
  ''' </summary>
  Public Function DetokenizeManifest(source As String) As String
    If source = "" Then
      Return source
    End If

    For Each token As String In Tokens.PropertyNames
      If Contains(token, "_PATH%", True) Then
        source = Replace(source, token, WebifyPath(Tokens.GetString(token, "")), True)
      ElseIf Contains(token, "_FILENAME%", True) Then
        source = Replace(source, token, WebifyPath(Tokens.GetString(token, "")), True)
      Else
        source = Replace(source, token, Tokens.GetString(token, ""), True)
      End If
    Next token

    source = Replace(source, "%NEW_GUID%", Guid.NewGuid.ToString("D"), True)

    Return source
  End Function
  ''' <summary>
  ''' Adds one case to the manifest rules: both keyword token spellings are turned into a run of
  ''' keyword elements instead of plain text.
  ''' </summary>
  Public Function DetokenizeMetadata(source As String) As String
    If source = "" Then
      Return source
    End If

    For Each token As String In Tokens.PropertyNames
      If Contains(token, "_PATH%", True) Then
        source = Replace(source, token, WebifyPath(Tokens.GetString(token, "")), True)
      ElseIf Contains(token, "_FILENAME%", True) Then
        source = Replace(source, token, WebifyPath(Tokens.GetString(token, "")), True)
      ElseIf Contains(token, "%METADATA_KEYWORDS%", True) OrElse Contains(token, "%META_KEYWORDS%", True) Then
        ' Example: "math; algebra;;" splits into "math", " algebra", "" and ""; the blank pieces
        ' are dropped and the others kept untrimmed, giving
        ' <keyword><string>math</string></keyword><keyword><string> algebra</string></keyword>. An
        ' empty value yields an empty replacement.
        Dim keywords() As String = Tokens.GetString(token, "").Split(";"c)
        Dim repl As String = String.Empty
        For Each keyword As String In keywords
          If keyword.Trim() <> "" Then
            repl += $"<keyword><string>{keyword}</string></keyword>"
          End If
        Next keyword
        source = Replace(source, token, repl, True)
      Else
        source = Replace(source, token, Tokens.GetString(token, ""), True)
      End If
    Next token

    source = Replace(source, "%NEW_GUID%", Guid.NewGuid.ToString("D"), True)

    Return source
  End Function
#End Region
#Region "Initialize the Tokens"
  ''' <summary>
  ''' Stored before all other tokens, so the project root and every later setting can refer to them.
  ''' </summary>
  Protected Sub InitializeCoreTokens(projectRoot As String, mdbPath As String, sqlCatalog As String, dbTitle As String, course As CourseDescription)
    Tokens.SetString("%APP_PATH%", My.Application.Info.DirectoryPath, EncodingTypes.None) ''# Path for the application executable
    Tokens.SetString("%MDB_PATH%", mdbPath, EncodingTypes.None) ''# Path for the .mdb file containing the content
    Tokens.SetString("%DATABASE_CATALOG%", sqlCatalog, EncodingTypes.None)
    Tokens.SetString("%DATABASE_TITLE%", dbTitle, EncodingTypes.None)
    Tokens.SetString("%DATABASE_TITLE_PATH%", SafePathname(dbTitle), EncodingTypes.None)
    Tokens.SetString("%DATABASE_TITLE_FILENAME%", SafeFilename(dbTitle), EncodingTypes.None)

    Tokens.SetString("%COURSE_TITLE%", course.Title, EncodingTypes.None)
    Tokens.SetString("%COURSE_TITLE_PATH%", SafePathname(course.Title), EncodingTypes.None)
    Tokens.SetString("%COURSE_TITLE_FILENAME%", SafeFilename(course.Title), EncodingTypes.None)

    Tokens.SetString("%COURSE_IDENTIFIER%", course.Identifier, EncodingTypes.None)
    Tokens.SetString("%COURSE_IDENTIFIER_PATH%", SafePathname(course.Identifier), EncodingTypes.None)
    Tokens.SetString("%COURSE_IDENTIFIER_FILENAME%", SafeFilename(course.Identifier), EncodingTypes.None)

    ' Allow deep tokenization of the project root
    projectRoot = Replace(projectRoot, "%APP_PATH%", Tokens.GetString("%APP_PATH%", ""), True)
    projectRoot = Replace(projectRoot, "%MDB_PATH%", Tokens.GetString("%MDB_PATH%", ""), True)
    projectRoot = Replace(projectRoot, "%DATABASE_CATALOG%", Tokens.GetString("%DATABASE_CATALOG%", ""), True)
    projectRoot = Replace(projectRoot, "%DATABASE_TITLE%", Tokens.GetString("%DATABASE_TITLE%", ""), True)
    projectRoot = Replace(projectRoot, "%DATABASE_TITLE_PATH%", Tokens.GetString("%DATABASE_TITLE_PATH%", ""), True)
    projectRoot = Replace(projectRoot, "%DATABASE_TITLE_FILENAME%", Tokens.GetString("%DATABASE_TITLE_FILENAME%", ""), True)
    projectRoot = Replace(projectRoot, "%COURSE_TITLE%", Tokens.GetString("%COURSE_TITLE%", ""), True)
    projectRoot = Replace(projectRoot, "%COURSE_TITLE_PATH%", Tokens.GetString("%COURSE_TITLE_PATH%", ""), True)
    projectRoot = Replace(projectRoot, "%COURSE_TITLE_FILENAME%", Tokens.GetString("%COURSE_TITLE_FILENAME%", ""), True)
    projectRoot = Replace(projectRoot, "%COURSE_IDENTIFIER%", Tokens.GetString("%COURSE_IDENTIFIER%", ""), True)
    projectRoot = Replace(projectRoot, "%COURSE_IDENTIFIER_PATH%", Tokens.GetString("%COURSE_IDENTIFIER_PATH%", ""), True)
    projectRoot = Replace(projectRoot, "%COURSE_IDENTIFIER_FILENAME%", Tokens.GetString("%COURSE_IDENTIFIER_FILENAME%", ""), True)
    ' Only the twelve core tokens above are expanded here. Any other token left in the setting
    ' stays literal in %PROJECT_ROOT% and is replaced later only if DetokenizeString visits it
    ' after %PROJECT_ROOT%.
    Tokens.SetString("%PROJECT_ROOT%", SafePathname(projectRoot), EncodingTypes.None) ''# Path for all folders, up to the name parents of the course folder
  End Sub
  ''' <summary>
  ''' Fills tokens for the current lesson, its parent and its top ancestor. A relative that cannot
  ''' be resolved gives a blank description, so its tokens become empty strings rather than raising
  ''' an error.
  ''' </summary>
  Protected Sub InitializeLessonTokens(lessonID As String, course As CourseDescription)
    ''# Lesson type
    If course.LessonDescriptions.Contains(lessonID) Then
      ' Stored as an integer; an id missing from the course's descriptions gets the Normal type.
      Tokens.SetInt("%LESSON_TYPE%", CInt(course.LessonDescriptions(lessonID).LessonType), EncodingTypes.None)
    Else
      Tokens.SetInt("%LESSON_TYPE%", LessonTypes.Normal, EncodingTypes.None)
    End If

    ''# Title, IDs, relative to current lesson
    Dim ancestor As LessonDescription
    ' If the lesson id is unknown, the placeholder uses the id itself as title and identifier.
    Dim ld As LessonDescription = GetValidDescription(course, lessonID, "_current")
    Tokens.SetString("%LESSON_ID%", lessonID, EncodingTypes.None)
    Tokens.SetString("%LESSON_TITLE%", ld.Title, EncodingTypes.None)
    Tokens.SetString("%LESSON_IDENTIFIER%", ld.Identifier, EncodingTypes.None)
    Tokens.SetString("%LESSON_TITLE_FILENAME%", SafeFilename(ld.Title), EncodingTypes.None)
    Tokens.SetString("%LESSON_IDENTIFIER_FILENAME%", SafeFilename(ld.Identifier), EncodingTypes.None)
    ld = Nothing
    ''# Title, IDs, relative to parent lesson
    ld = GetValidDescription(course, lessonID, "_parent")
    ' Reads the description's LessonID rather than the argument, so an unresolved parent gives an
    ' empty id.
    Tokens.SetString("%PARENT_ID%", ld.LessonID, EncodingTypes.None)
    Tokens.SetString("%PARENT_TITLE%", ld.Title, EncodingTypes.None)
    Tokens.SetString("%PARENT_IDENTIFIER%", ld.Identifier, EncodingTypes.None)
    Tokens.SetString("%PARENT_TITLE_FILENAME%", SafeFilename(ld.Title), EncodingTypes.None)
    Tokens.SetString("%PARENT_IDENTIFIER_FILENAME%", SafeFilename(ld.Identifier), EncodingTypes.None)
    ld = Nothing
    ''# Title, IDs, relative to top ancestor lesson
    ld = GetValidDescription(course, lessonID, "_topAncestor")
    Tokens.SetString("%TOP_ID%", ld.LessonID, EncodingTypes.None)
    Tokens.SetString("%TOP_TITLE%", ld.Title, EncodingTypes.None)
    Tokens.SetString("%TOP_IDENTIFIER%", ld.Identifier, EncodingTypes.None)
    Tokens.SetString("%TOP_TITLE_FILENAME%", SafeFilename(ld.Title), EncodingTypes.None)
    Tokens.SetString("%TOP_IDENTIFIER_FILENAME%", SafeFilename(ld.Identifier), EncodingTypes.None)
    ld = Nothing

    ''# Title, IDs, relative to current lesson
    ld = GetValidDescription(course, lessonID, "_current")
    ' Seeds the path tokens with only the current lesson's name, and the loop below prepends
    ' ancestors. Each level is cleaned as a single name with SafeFilename.
    Tokens.SetString("%LESSON_TITLE_PATH%", SafeFilename(ld.Title), EncodingTypes.None)
    Tokens.SetString("%LESSON_IDENTIFIER_PATH%", SafeFilename(ld.Identifier), EncodingTypes.None)
    ld = Nothing
    ' Walks upward from the parent until the lookup gives Nothing. Example for Top > Unit > Page
    ' with Page current: after Unit, %LESSON_TITLE_PATH% is Unit\Page and %PARENT_TITLE_PATH% is
    ' Unit; after Top they are Top\Unit\Page and Top\Unit. The parent tokens start unset, and
    ' combining a name with an empty string leaves the name unchanged.
    ancestor = course.LessonDescriptions(course.Map.ParentOf(lessonID))
    Do Until ancestor Is Nothing
      ''# Run "recursively" through all ancestors, building up the paths
      ld = ancestor
      Tokens.SetString("%LESSON_TITLE_PATH%", IO.Path.Combine(SafeFilename(ld.Title), Tokens.GetString("%LESSON_TITLE_PATH%", "")), EncodingTypes.None)
      Tokens.SetString("%LESSON_IDENTIFIER_PATH%", IO.Path.Combine(SafeFilename(ld.Identifier), Tokens.GetString("%LESSON_IDENTIFIER_PATH%", "")), EncodingTypes.None)
      Tokens.SetString("%PARENT_TITLE_PATH%", IO.Path.Combine(SafeFilename(ld.Title), Tokens.GetString("%PARENT_TITLE_PATH%", "")), EncodingTypes.None)
      Tokens.SetString("%PARENT_IDENTIFIER_PATH%", IO.Path.Combine(SafeFilename(ld.Identifier), Tokens.GetString("%PARENT_IDENTIFIER_PATH%", "")), EncodingTypes.None)
      ld = Nothing
      ancestor = course.LessonDescriptions(course.Map.ParentOf(ancestor.LessonID))
    Loop
    ''# Title, IDs, relative to top ancestor lesson
    ld = GetValidDescription(course, lessonID, "_topAncestor")
    ' Top tokens hold only the top ancestor's own name, not a chain of folders.
    Tokens.SetString("%TOP_TITLE_PATH%", SafeFilename(ld.Title), EncodingTypes.None)
    Tokens.SetString("%TOP_IDENTIFIER_PATH%", SafeFilename(ld.Identifier), EncodingTypes.None)
    ld = Nothing

    ' Path tokens flattened into file names, for renaming lesson folders
    Tokens.SetString("%LESSON_TITLE_PATH_FILENAME%", SafeFilename(Tokens.GetString("%LESSON_TITLE_PATH%", ""), "_"), EncodingTypes.None)
    Tokens.SetString("%LESSON_IDENTIFIER_PATH_FILENAME%", SafeFilename(Tokens.GetString("%LESSON_IDENTIFIER_PATH%", ""), "_"), EncodingTypes.None)
    Tokens.SetString("%PARENT_TITLE_PATH_FILENAME%", SafeFilename(Tokens.GetString("%PARENT_TITLE_PATH%", ""), "_"), EncodingTypes.None)
    Tokens.SetString("%PARENT_IDENTIFIER_PATH_FILENAME%", SafeFilename(Tokens.GetString("%PARENT_IDENTIFIER_PATH%", ""), "_"), EncodingTypes.None)
    Tokens.SetString("%TOP_TITLE_PATH_FILENAME%", SafeFilename(Tokens.GetString("%TOP_TITLE_PATH%", ""), "_"), EncodingTypes.None)
    Tokens.SetString("%TOP_IDENTIFIER_PATH_FILENAME%", SafeFilename(Tokens.GetString("%TOP_IDENTIFIER_PATH%", ""), "_"), EncodingTypes.None)
  End Sub
  ''' <summary>
  ''' Resolves three configured paths that may refer to one another.
  ''' </summary>
  Protected Sub InitializeMediaTokens(mediaProperties As PersistedPropertiesCollection)
    '# First, translate any media_tokens to a recursive path
    Dim mediaPath As String = GetNonRecursivePathToken(mediaProperties.GetString("MediaPath", ""), "%MEDIA_PATH%")
    Dim reportPath As String = GetNonRecursivePathToken(mediaProperties.GetString("ProjectReportPath", ""), "%REPORT_PATH%")
    Dim reportSubstitutionPath As String = GetNonRecursivePathToken(mediaProperties.GetString("ReportSubstitutionPath", ""), "%REPORT_MEDIA_PATH%")
    '# Second, guard against circular references
    mediaPath = RemoveCircularReference(mediaPath, "%MEDIA_PATH%", reportPath, "%REPORT_PATH%")
    mediaPath = RemoveCircularReference(mediaPath, "%MEDIA_PATH%", reportSubstitutionPath, "%REPORT_MEDIA_PATH%")
    reportPath = RemoveCircularReference(reportPath, "%REPORT_PATH%", reportSubstitutionPath, "%REPORT_MEDIA_PATH%")
    '# Third, set the non-recursive path tokens (for future reference by the other tokens) 
    Tokens.SetString("%MEDIA_PATH%", mediaPath, EncodingTypes.None)
    Tokens.SetString("%REPORT_PATH%", reportPath, EncodingTypes.None)
    Tokens.SetString("%REPORT_MEDIA_PATH%", reportSubstitutionPath, EncodingTypes.None)
    '# Fourth, detokenize the media, project report, and report substitution paths
    mediaPath = DetokenizePath(mediaPath)
    reportPath = DetokenizePath(reportPath)
    reportSubstitutionPath = DetokenizePath(reportSubstitutionPath)
    '# Finally, set the detokenized values
    Tokens.SetString("%MEDIA_PATH%", mediaPath, EncodingTypes.None)
    Tokens.SetString("%REPORT_PATH%", reportPath, EncodingTypes.None)
    Tokens.SetString("%REPORT_MEDIA_PATH%", reportSubstitutionPath, EncodingTypes.None)
  End Sub
  ''' <summary>
  ''' Applies the same three-phase scheme as InitializeMediaTokens to eleven export settings, with
  ''' defaults from ExportDefaults for the lesson data, lesson media, lesson file, manifest and
  ''' metadata names. The settings may use core, lesson and media tokens, which are already
  ''' expanded; classification and metadata tokens are stored later, so they stay literal here.
  ''' </summary>
  Protected Sub InitializeExportTokens(exportProperties As PersistedPropertiesCollection)
    Dim exportSource As String = GetNonRecursivePathToken(exportProperties.GetString("OtherSource", ""), "%SHELL_SOURCE_PATH%")
    Dim packageRoot As String = GetNonRecursivePathToken(exportProperties.GetString("RootPath", ""), "%PACKAGE_ROOT_PATH%")
    Dim packageLessonData As String = GetNonRecursivePathToken(exportProperties.GetString("DataPath", ExportDefaults.DefaultLessonDataPath), "%PACKAGE_LESSON_DATA_PATH%")
    Dim packageLessonMedia As String = GetNonRecursivePathToken(exportProperties.GetString("MediaPath", ExportDefaults.DefaultLessonMediaPath), "%PACKAGE_LESSON_MEDIA_PATH%")
    Dim packageShell As String = GetNonRecursivePathToken(exportProperties.GetString("OtherPath", ""), "%PACKAGE_SHELL_PATH%")
    ' The lesson and zip file names use the file-name variant; every other setting, including the
    ' manifest and metadata names, uses the path variant.
    Dim packageLessonFilename As String = GetNonRecursiveFilenameToken(exportProperties.GetString("LessonFilename", ExportDefaults.DefaultLessonXMLFilename), "%PACKAGE_LESSON_FILENAME%")
    Dim packageImsManifest As String = GetNonRecursivePathToken(exportProperties.GetString("ManifestFilename", ExportDefaults.DefaultManifestFilename), "%MANIFEST_FILENAME%")
    Dim packageMetadataFile As String = GetNonRecursivePathToken(exportProperties.GetString("MetadataFilename", ExportDefaults.DefaultMetadataFilename), "%METADATA_FILENAME%")
    Dim additionalSource As String = GetNonRecursivePathToken(exportProperties.GetString("AdditionalSource", ""), "%ADDITIONAL_SOURCE_PATH%")
    Dim packageAdditional As String = GetNonRecursivePathToken(exportProperties.GetString("AdditionalPath", ""), "%PACKAGE_ADDITIONAL_PATH%")
    Dim packageZipFilename As String = GetNonRecursiveFilenameToken(exportProperties.GetString("ZipFilename", ""), "%PACKAGE_ZIP_FILENAME%")

    ' Pairs are checked one at a time, each trimming only its first value; the package additional
    ' path and the zip, manifest and metadata names take part in no check.
    exportSource = RemoveCircularReference(exportSource, "%SHELL_SOURCE_PATH%", packageRoot, "%PACKAGE_ROOT_PATH%")
    exportSource = RemoveCircularReference(exportSource, "%SHELL_SOURCE_PATH%", packageLessonData, "%PACKAGE_LESSON_DATA_PATH%")
    exportSource = RemoveCircularReference(exportSource, "%SHELL_SOURCE_PATH%", packageLessonMedia, "%PACKAGE_LESSON_MEDIA_PATH%")
    exportSource = RemoveCircularReference(exportSource, "%SHELL_SOURCE_PATH%", packageShell, "%PACKAGE_SHELL_PATH%")
    exportSource = RemoveCircularReference(exportSource, "%SHELL_SOURCE_PATH%", packageLessonFilename, "%PACKAGE_LESSON_FILENAME%")

    additionalSource = RemoveCircularReference(additionalSource, "%ADDITIONAL_SOURCE_PATH%", exportSource, "%SHELL_SOURCE_PATH%")
    additionalSource = RemoveCircularReference(additionalSource, "%ADDITIONAL_SOURCE_PATH%", packageRoot, "%PACKAGE_ROOT_PATH%")
    additionalSource = RemoveCircularReference(additionalSource, "%ADDITIONAL_SOURCE_PATH%", packageLessonData, "%PACKAGE_LESSON_DATA_PATH%")
    additionalSource = RemoveCircularReference(additionalSource, "%ADDITIONAL_SOURCE_PATH%", packageLessonMedia, "%PACKAGE_LESSON_MEDIA_PATH%")
    additionalSource = RemoveCircularReference(additionalSource, "%ADDITIONAL_SOURCE_PATH%", packageShell, "%PACKAGE_SHELL_PATH%")
    additionalSource = RemoveCircularReference(additionalSource, "%ADDITIONAL_SOURCE_PATH%", packageLessonFilename, "%PACKAGE_LESSON_FILENAME%")

    packageRoot = RemoveCircularReference(packageRoot, "%PACKAGE_ROOT_PATH%", packageLessonData, "%PACKAGE_LESSON_DATA_PATH%")
    packageRoot = RemoveCircularReference(packageRoot, "%PACKAGE_ROOT_PATH%", packageLessonMedia, "%PACKAGE_LESSON_MEDIA_PATH%")
    packageRoot = RemoveCircularReference(packageRoot, "%PACKAGE_ROOT_PATH%", packageShell, "%PACKAGE_SHELL_PATH%")
    packageRoot = RemoveCircularReference(packageRoot, "%PACKAGE_ROOT_PATH%", packageLessonFilename, "%PACKAGE_LESSON_FILENAME%")

    packageLessonData = RemoveCircularReference(packageLessonData, "%PACKAGE_LESSON_DATA_PATH%", packageLessonMedia, "%PACKAGE_LESSON_MEDIA_PATH%")
    packageLessonData = RemoveCircularReference(packageLessonData, "%PACKAGE_LESSON_DATA_PATH%", packageShell, "%PACKAGE_SHELL_PATH%")
    packageLessonData = RemoveCircularReference(packageLessonData, "%PACKAGE_LESSON_DATA_PATH%", packageLessonFilename, "%PACKAGE_LESSON_FILENAME%")

    packageLessonMedia = RemoveCircularReference(packageLessonMedia, "%SHELL_SOURCE_PATH%", packageShell, "%PACKAGE_SHELL_PATH%")
    packageLessonMedia = RemoveCircularReference(packageLessonMedia, "%SHELL_SOURCE_PATH%", packageLessonFilename, "%PACKAGE_LESSON_FILENAME%")

    packageShell = RemoveCircularReference(packageShell, "%PACKAGE_SHELL_PATH%", packageLessonFilename, "%PACKAGE_LESSON_FILENAME%")

    ' Raw values first, so that the expansion below can substitute the export settings into one
    ' another.
    Tokens.SetString("%SHELL_SOURCE_PATH%", exportSource, EncodingTypes.None)
    Tokens.SetString("%ADDITIONAL_SOURCE_PATH%", additionalSource, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_ROOT_PATH%", packageRoot, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_LESSON_DATA_PATH%", packageLessonData, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_LESSON_MEDIA_PATH%", packageLessonMedia, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_SHELL_PATH%", packageShell, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_ADDITIONAL_PATH%", packageAdditional, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_LESSON_FILENAME%", packageLessonFilename, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_ZIP_FILENAME%", packageZipFilename, EncodingTypes.None)
    Tokens.SetString("%MANIFEST_FILENAME%", packageImsManifest, EncodingTypes.None)
    Tokens.SetString("%METADATA_FILENAME%", packageMetadataFile, EncodingTypes.None)

    ' All eleven values, file names included, are expanded with DetokenizePath.
    exportSource = DetokenizePath(exportSource)
    additionalSource = DetokenizePath(additionalSource)
    packageRoot = DetokenizePath(packageRoot)
    packageLessonData = DetokenizePath(packageLessonData)
    packageLessonMedia = DetokenizePath(packageLessonMedia)
    packageShell = DetokenizePath(packageShell)
    packageAdditional = DetokenizePath(packageAdditional)
    packageLessonFilename = DetokenizePath(packageLessonFilename)
    packageZipFilename = DetokenizePath(packageZipFilename)
    packageImsManifest = DetokenizePath(packageImsManifest)
    packageMetadataFile = DetokenizePath(packageMetadataFile)

    ' The final values replace the raw ones under the same names.
    Tokens.SetString("%SHELL_SOURCE_PATH%", exportSource, EncodingTypes.None)
    Tokens.SetString("%ADDITIONAL_SOURCE_PATH%", additionalSource, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_ROOT_PATH%", packageRoot, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_LESSON_DATA_PATH%", packageLessonData, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_LESSON_MEDIA_PATH%", packageLessonMedia, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_SHELL_PATH%", packageShell, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_ADDITIONAL_PATH%", packageAdditional, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_LESSON_FILENAME%", packageLessonFilename, EncodingTypes.None)
    Tokens.SetString("%PACKAGE_ZIP_FILENAME%", packageZipFilename, EncodingTypes.None)
    Tokens.SetString("%MANIFEST_FILENAME%", packageImsManifest, EncodingTypes.None)
    Tokens.SetString("%METADATA_FILENAME%", packageMetadataFile, EncodingTypes.None)

  End Sub
  ''' <summary>
  ''' Derives one classification for the whole course from its mapped lessons and the project
  ''' settings.
  ''' </summary>
  Protected Sub InitializeCourseClassificationToken(course As CourseDescription, projectProperties As PersistedPropertiesCollection)
    Tokens.SetString("%COURSE_CLASSIFICATION%", ClassificationCalculator.CalculateClassification(course.Map.ToCollection(course.LessonDescriptions), projectProperties), EncodingTypes.None)
  End Sub
  Protected Sub InitializeMetadataTokens(lesson As Lesson)
    ' Without a lesson an empty collection is used instead, so every metadata token is stored as
    ' an empty string.
    Dim props As PersistedPropertiesCollection = If(lesson Is Nothing, New PersistedPropertiesCollection("properties"), lesson.Properties)
    Dim metaDescription As String = props.GetString("Meta_Description", String.Empty)
    Dim metaKeywords As String = props.GetString("Meta_Keywords", String.Empty)
    Dim metaCourseNumber As String = props.GetString("Meta_CourseNumber", String.Empty)
    Dim metaEntry As String = props.GetString("Meta_Entry", String.Empty)
    Dim metaPrefix As String = props.GetString("Meta_Prefix", String.Empty)
    '# First, create tokens from the metadata_X properties
    Tokens.SetString("%METADATA_DESCRIPTION%", metaDescription, EncodingTypes.None)
    Tokens.SetString("%METADATA_KEYWORDS%", metaKeywords, EncodingTypes.None)
    Tokens.SetString("%METADATA_COURSE_NUMBER%", metaCourseNumber, EncodingTypes.None)
    Tokens.SetString("%METADATA_ENTRY%", metaEntry, EncodingTypes.None)
    Tokens.SetString("%METADATA_PREFIX%", metaPrefix, EncodingTypes.None)
    '# *HISTORICAL, pre 2016: Create tokens from the meta_X properties*
    Tokens.SetString("%META_DESCRIPTION%", metaDescription, EncodingTypes.None)
    Tokens.SetString("%META_KEYWORDS%", metaKeywords, EncodingTypes.None)
    Tokens.SetString("%META_COURSE_NUMBER%", metaCourseNumber, EncodingTypes.None)
    Tokens.SetString("%META_ENTRY%", metaEntry, EncodingTypes.None)
    Tokens.SetString("%META_PREFIX%", metaPrefix, EncodingTypes.None)
  End Sub
#End Region
#Region "Helper Methods"
  ''' <summary>
  ''' Never returns Nothing: a missing entry or an exception during the lookup gives a placeholder.
  ''' For _current the placeholder reuses the id for all its text fields; any other relative
  ''' location is resolved through the course map and falls back to an all-blank description.
  ''' </summary>
  Protected Function GetValidDescription(course As CourseDescription, lessonID As String, relativeLocation As String) As LessonDescription
    If relativeLocation = "_current" Then
      Try
        Dim ld As LessonDescription = course.LessonDescriptions(lessonID)
        If ld Is Nothing Then
          ld = New LessonDescription(lessonID, lessonID, lessonID, LessonTypes.Normal, "")
        End If
        Return ld

      Catch ex As Exception
        Return New LessonDescription(lessonID, lessonID, lessonID, LessonTypes.Normal, "")
      End Try
    Else
      Try
        Dim ld As LessonDescription = course.LessonDescriptions(course.Map.RelativeOf(lessonID, relativeLocation))
        If ld Is Nothing Then
          ld = New LessonDescription("", "", "", LessonTypes.Normal, "")
        End If
        Return ld
      Catch ex As Exception
        Return New LessonDescription("", "", "", LessonTypes.Normal, "")
      End Try
    End If
  End Function
  ''' <summary>
  ''' Removes the named token from its own setting before expanding, so a value cannot expand into
  ''' itself; the three variants differ only in the final cleaning step.
  ''' </summary>
  Protected Function GetNonRecursiveStringToken(source As String, token As String) As String
    source = Replace(source, token, "", True)
    Return DetokenizeString(source)
  End Function
  Protected Function GetNonRecursivePathToken(source As String, token As String) As String
    source = Replace(source, token, "", True)
    Return DetokenizePath(source)
  End Function
  Protected Function GetNonRecursiveFilenameToken(source As String, token As String) As String
    source = Replace(source, token, "", True)
    Return DetokenizeFilename(source)
  End Function
  ''' <summary>
  ''' Trims primaryItem only when each item names the other's token, and a one-way reference is left
  ''' for later expansion. Example: primary %B%\x with secondary %A%\y, where %A% and %B% are their
  ''' tokens, returns \x.
  ''' </summary>
  Protected Function RemoveCircularReference(primaryItem As String, primaryToken As String, secondaryItem As String, secondaryToken As String) As String
    If Contains(primaryItem, secondaryToken, True) AndAlso Contains(secondaryItem, primaryToken, True) Then
      Return Replace(primaryItem, secondaryToken, "", True)
    End If
    Return primaryItem
  End Function
  ''' <summary>
  ''' Picks the highest configured classification level used by any lesson. Example with levels
  ''' Public, Internal and Restricted: lessons marked internal, Public and custom give index max(1,
  ''' 0) = 1 and return Internal as spelled in the settings. When no lesson matches a level, one
  ''' free-text value is returned, compared without case so A and a count as one, but two different
  ''' values give an empty string; any level match overrides free text.
  ''' </summary>
  Friend Shared Function GetCalculatedClassification(descriptions As LessonDescriptionCollection, projectProps As PersistedPropertiesCollection) As String
    ' -1 means no level seen yet, and Math.Max keeps the highest index found.
    Dim index As Integer = -1
    Dim levelIndex As Integer = -1
    Dim classification As String = ""
    Dim duplicateClassification As Boolean = False

    For Each ld As LessonDescription In descriptions
      If Not String.IsNullOrEmpty(ld.Classification) Then
        levelIndex = IndexOfClassification(ld.Classification, projectProps)
        If levelIndex = -1 Then
          If String.IsNullOrEmpty(classification) Then
            classification = ld.Classification
          ElseIf classification.ToLower <> ld.Classification.ToLower Then
            duplicateClassification = True
          End If
        Else
          index = Math.Max(levelIndex, index)
        End If
      End If
    Next ld

    If index < 0 Then
      If duplicateClassification Then
        Return ""
      Else
        Return classification
      End If
    Else
      Return ClassificationAtIndex(index, projectProps)
    End If
  End Function
  ''' <summary>
  ''' Compares lowercased names, so case is ignored; a missing Classification group or Levels list
  ''' reads as empty and gives -1.
  ''' </summary>
  Protected Shared Function IndexOfClassification(classification As String, projectProps As PersistedPropertiesCollection) As Integer
    If String.IsNullOrEmpty(classification) Then
      Return -1
    End If
    classification = classification.ToLower
    Dim classificationLevels As ChildElementCollection = CType(CType(projectProps.GetValue("Classification", New PersistedPropertiesCollection("properties")), PersistedPropertiesCollection).GetValue("Levels", New ChildElementCollection("children")), ChildElementCollection)
    For i As Integer = 0 To classificationLevels.Length - 1
      If classificationLevels(i).Name.ToLower = classification Then
        Return i
      End If
    Next
    Return -1
  End Function
  ''' <summary>
  ''' Returns an empty string for a negative or out-of-range index or for Nothing properties, and
  ''' otherwise the level's name with its stored casing.
  ''' </summary>
  Protected Shared Function ClassificationAtIndex(index As Integer, projectProps As PersistedPropertiesCollection) As String
    If index < 0 OrElse IsNothing(projectProps) Then
      Return ""
    End If

    Dim classificationLevels As ChildElementCollection = CType(CType(projectProps.GetValue("Classification", New PersistedPropertiesCollection("properties")), PersistedPropertiesCollection).GetValue("Levels", New ChildElementCollection("children")), ChildElementCollection)
    If index < classificationLevels.Count Then
      Return classificationLevels(index).Name
    End If
    Return ""
  End Function
#End Region
End Class
