' Gathers the paths, filenames, templates and flags needed to package one lesson, reading them in
' the constructor from a Detokenizer's token table and from the course's export properties. Source
' and package-root paths are normalized. Each full path is the package root combined with a
' relative path, and the manifest and metadata names are also denormalized. The zip file goes into
' the parent folder of the package root. The constructors never set Lesson, so callers assign it
' before reading OutputLesson.
Option Explicit On
Option Strict On

Imports System.IO
Imports Impression.DB
Imports Impression.Persistence
Friend Class PackageHelper
    Public ReadOnly LessonID As String = String.Empty
    Public ReadOnly LessonTitle As String = String.Empty
    Public Detokenizer As Detokenizer = Nothing
    Public Lesson As Lesson = Nothing

    Public MediaSourcePath As String = String.Empty
    Public OtherFilesSourcePath As String = String.Empty
    Public AdditionalFilesSourcePath As String = String.Empty
    Public PackageRootPath As String = String.Empty
    Public LessonDataRelativePath As String = String.Empty
    Public LessonMediaRelativePath As String = String.Empty
    Public OtherFilesRelativePath As String = String.Empty
    Public AdditionalFilesRelativePath As String = String.Empty
    Public LessonFilename As String = String.Empty
    Public LessonDataFullPath As String = String.Empty
    Public LessonMediaFullPath As String = String.Empty
    Public OtherFilesFullPath As String = String.Empty
    Public AdditionalFilesFullPath As String = String.Empty
    Public ManifestTemplate As String = String.Empty
    Public MetadataTemplate As String = String.Empty
    Public OptimizeFlags As LessonOptimizeFlags = LessonOptimizeFlags.none
    Public OutputFlags As XMLOutputFlags = XMLOutputFlags.none
    Public ZipFilename As String = String.Empty
    Public ManifestFilename As String = String.Empty
    Public ManifestFullName As String = String.Empty
    Public MetadataFilename As String = String.Empty
    Public MetadataFullName As String = String.Empty
    Public GlossarySourcePath As String = String.Empty
    Public CreateLessonJs As Boolean = False

    ''' <summary>
    ''' Sets only the ID: every path, template and flag keeps its empty or none default, and
    ''' Detokenizer stays Nothing.
    ''' </summary>
    Friend Sub New(lessonID As String)
        Me.LessonID = lessonID
    End Sub
    Public Sub New(lessonID As String, course As CourseDescription, contentDB As ContentDatabase)
        Me.New(lessonID, course, contentDB, lessonID)
    End Sub
    ''' <summary>
    ''' lessonID drives the Detokenizer and the title lookup, while LessonID exposes publicLessonID,
    ''' so the two can differ.
    ''' </summary>
    Public Sub New(lessonID As String, course As CourseDescription, contentDB As ContentDatabase, publicLessonID As String)
        Me.LessonID = publicLessonID
        Detokenizer = New Detokenizer(lessonID, course, contentDB)

        If (Not course Is Nothing AndAlso Not course.LessonDescriptions Is Nothing AndAlso course.LessonDescriptions.Contains(lessonID)) Then
            LessonTitle = course.LessonDescriptions.Item(lessonID).Title
        End If
        ' Falls back to the raw lessonID when the course has no matching description or that
        ' description's title is empty.
        If LessonTitle = "" Then
            LessonTitle = lessonID
        End If

        ' A missing token reads as an empty string after Trim. Only the source and root paths go
        ' through NormalizePath; relative paths and filenames are kept as read.
        With Detokenizer.Tokens
            MediaSourcePath = NormalizePath(.GetString("%MEDIA_PATH%", "").Trim)
            OtherFilesSourcePath = NormalizePath(.GetString("%SHELL_SOURCE_PATH%", "").Trim)
            AdditionalFilesSourcePath = NormalizePath(.GetString("%ADDITIONAL_SOURCE_PATH%", "").Trim)
            PackageRootPath = NormalizePath(.GetString("%PACKAGE_ROOT_PATH%", "").Trim)
            LessonDataRelativePath = .GetString("%PACKAGE_LESSON_DATA_PATH%", "").Trim
            LessonMediaRelativePath = .GetString("%PACKAGE_LESSON_MEDIA_PATH%", "").Trim
            OtherFilesRelativePath = .GetString("%PACKAGE_SHELL_PATH%", "").Trim
            AdditionalFilesRelativePath = .GetString("%PACKAGE_ADDITIONAL_PATH%", "").Trim
            LessonFilename = .GetString("%PACKAGE_LESSON_FILENAME%", "").Trim
            ZipFilename = .GetString("%PACKAGE_ZIP_FILENAME%", "").Trim
            ManifestFilename = .GetString("%MANIFEST_FILENAME%", "").Trim
            MetadataFilename = .GetString("%METADATA_FILENAME%", "").Trim
        End With

        ' Every full path depends on PackageRootPath, so these lines must come after the token
        ' reads above.
        LessonDataFullPath = CombinePaths(PackageRootPath, LessonDataRelativePath)
        LessonMediaFullPath = CombinePaths(PackageRootPath, LessonMediaRelativePath)
        OtherFilesFullPath = CombinePaths(PackageRootPath, OtherFilesRelativePath)
        AdditionalFilesFullPath = CombinePaths(PackageRootPath, AdditionalFilesRelativePath)
        ManifestFullName = DenormalizePath(CombinePaths(PackageRootPath, ManifestFilename))
        MetadataFullName = DenormalizePath(CombinePaths(PackageRootPath, MetadataFilename))

        ' Export settings come from the course's own project properties when present, and
        ' otherwise from the content database's course. Both branches read the same keys with the
        ' same defaults, passing a new "properties" collection as the default for the export
        ' group.
        If course.ProjectProperties Is Nothing Then
            With contentDB.Course.GetProjectProperties.GetPPC("export", New PersistedPropertiesCollection("properties"))
                GlossarySourcePath = Detokenizer.DetokenizePath(.GetString("GlossarySource", ""))
                ManifestTemplate = .GetString("ManifestTemplate", "")
                MetadataTemplate = .GetString("MetadataTemplate", "")
                ' Stored integers are cast straight to the flag enums, so any stored bit
                ' combination is accepted unchanged.
                OptimizeFlags = CType(.GetInt("LessonOptimizeFlags", CInt(ExportDefaults.DefaultLessonOptimizeFlags)), LessonOptimizeFlags)
                OutputFlags = CType(.GetInt("LessonXMLOutputFlags", CInt(ExportDefaults.DefaultLessonXMLOutputFlags)), XMLOutputFlags)
                CreateLessonJs = .GetBoolean("CreateLessonJs", False)
            End With
        Else
            With course.ProjectProperties.GetPPC("export", New PersistedPropertiesCollection("properties"))
                GlossarySourcePath = Detokenizer.DetokenizePath(.GetString("GlossarySource", ""))
                ManifestTemplate = .GetString("ManifestTemplate", "")
                MetadataTemplate = .GetString("MetadataTemplate", "")

                OptimizeFlags = CType(.GetInt("LessonOptimizeFlags", CInt(ExportDefaults.DefaultLessonOptimizeFlags)), LessonOptimizeFlags)
                OutputFlags = CType(.GetInt("LessonXMLOutputFlags", CInt(ExportDefaults.DefaultLessonXMLOutputFlags)), XMLOutputFlags)
                CreateLessonJs = .GetBoolean("CreateLessonJs", False)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Returns the normalized parent folder of an existing package root, or the root itself when it
    ''' has no parent, such as a drive root; for example C:\out\pkg gives C:\out. A missing root or
    ''' any file-system error gives an empty string.
    ''' </summary>
    Public Function GetZipFilePath() As String
        Try
            With My.Computer.FileSystem
                If .DirectoryExists(PackageRootPath) Then
                    If .GetDirectoryInfo(PackageRootPath).Parent Is Nothing Then
                        Return PackageRootPath
                    Else
                        Return NormalizePath(.GetDirectoryInfo(PackageRootPath).Parent.FullName)
                    End If
                End If
            End With
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public ReadOnly Property PackageRootPathValid As Boolean
        Get
            ' An unset root is reported invalid before any file-system call is made.
            If PackageRootPath = "" Then
                Return False
            End If
            Try
                My.Computer.FileSystem.DirectoryExists(PackageRootPath)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every read, so it follows later changes to PackageRootPath or ZipFilename.
    ''' </summary>
    Public ReadOnly Property ZipFullName As String
        Get
            Return DenormalizePath(CombinePaths(GetZipFilePath, ZipFilename))
        End Get
    End Property
    ''' <summary>
    ''' Derived from ManifestFullName on each read rather than stored, so it tracks that field.
    ''' </summary>
    Public ReadOnly Property ManifestFullPath As String
        Get
            Return My.Computer.FileSystem.GetParentPath(Me.ManifestFullName)
        End Get
    End Property
    Public ReadOnly Property MetadataFullPath As String
        Get
            Return My.Computer.FileSystem.GetParentPath(Me.MetadataFullName)
        End Get
    End Property

    ' These are tokens added by the exportToProject code, 
    '   places we want the functionality of the activity packager but in different location/file configurations.
    '   * in functions such as exportToProject we want to be able to stripout some of these tokens to make
    '   * a lesson file specific to a particular course.
    Public ReadOnly Property OutputLesson As Lesson
        Get
            ' With no lesson, or without the includeLessonTokens bit, the stored Lesson instance
            ' itself is returned rather than a clone.
            If Not Lesson Is Nothing AndAlso (OutputFlags And XMLOutputFlags.includeLessonTokens) <> 0 Then
                ' Copies fourteen token values from the detokenizer into named properties, and
                ' each missing token becomes an empty string.
                Dim pt As New PersistedPropertiesCollection("Tokens")
                With pt
                    .SetString("DatabaseTitle", Detokenizer.Tokens.GetString("%DATABASE_TITLE%", ""), EncodingTypes.none)
                    .SetString("LessonID", Detokenizer.Tokens.GetString("%LESSON_ID%", ""), EncodingTypes.none)
                    .SetString("LessonTitle", Detokenizer.Tokens.GetString("%LESSON_TITLE%", ""), EncodingTypes.none)
                    .SetString("LessonIdentifier", Detokenizer.Tokens.GetString("%LESSON_IDENTIFIER%", ""), EncodingTypes.none)
                    .SetString("LessonTitlePath", Detokenizer.Tokens.GetString("%LESSON_TITLE_PATH%", ""), EncodingTypes.none)
                    .SetString("LessonIdentifierPath", Detokenizer.Tokens.GetString("%LESSON_IDENTIFIER_PATH%", ""), EncodingTypes.none)
                    .SetString("ParentTitle", Detokenizer.Tokens.GetString("%PARENT_TITLE%", ""), EncodingTypes.none)
                    .SetString("ParentIdentifier", Detokenizer.Tokens.GetString("%PARENT_IDENTIFIER%", ""), EncodingTypes.none)
                    .SetString("ParentTitlePath", Detokenizer.Tokens.GetString("%PARENT_TITLE_PATH%", ""), EncodingTypes.none)
                    .SetString("ParentIdentifierPath", Detokenizer.Tokens.GetString("%PARENT_IDENTIFIER_PATH%", ""), EncodingTypes.none)
                    .SetString("TopTitle", Detokenizer.Tokens.GetString("%TOP_TITLE%", ""), EncodingTypes.none)
                    .SetString("TopIdentifier", Detokenizer.Tokens.GetString("%TOP_IDENTIFIER%", ""), EncodingTypes.none)
                    .SetString("TopTitlePath", Detokenizer.Tokens.GetString("%TOP_TITLE_PATH%", ""), EncodingTypes.none)
                    .SetString("TopIdentifierPath", Detokenizer.Tokens.GetString("%TOP_IDENTIFIER_PATH%", ""), EncodingTypes.none)
                End With

                ' The Tokens collection is set on the clone rather than on Lesson, and each read
                ' of this property builds a new clone.
                Dim temp As Lesson = Lesson.Clone
                temp.Properties.SetPPC("Tokens", pt, EncodingTypes.none)
                Return temp
            Else
                Return Lesson
            End If
        End Get
    End Property
End Class
