' Builds distributable packages for one lesson, a whole course (one package and ZIP per lesson) or
' a unified course (all lessons in one package root with a single manifest and ZIP). Each public
' Package* method validates its inputs and creates a PackageHelper per lesson. It then runs a
' fixed sequence: clear and create the package root, write lesson data, copy media, other,
' additional and glossary files, generate the manifest and metadata, zip, and optionally delete
' the unzipped files. The file-copy steps fill list tokens on each helper's Detokenizer, which the
' manifest and metadata generators later read, so they must run first. The _active flag blocks
' overlapping jobs, and _cancelled is set by Cancel or by event handlers. NotifyProgress turns
' _cancelled into a PackageCancelException that unwinds to the public method's catch block.
Imports Impression.Persistence

''' <summary>
''' Callers observe a job through four events. PackageBegin is raised once at the start of every
''' Package* call that gets past the busy check. PackageEnd is raised once from its Finally block.
''' PackagerProgress carries each step's message, lesson ID and optional exception.
''' PackagerZipProgress relays the zip packager's progress. A handler of either progress event can
''' request cancellation by setting the args' Cancel property.
''' </summary>
Public Class Packager

#Region " Packager.PackageBegin event "
    'Defines the event handler delegate
    Public Delegate Sub PackageBeginEventHandler(sender As Object, e As EventArgs)
    'Define the event
    Public Event PackageBegin As Packager.PackageBeginEventHandler
#End Region

#Region " Packager.PackagerProgress event "
    'Defines the event handler delegate
    Public Delegate Sub PackagerProgressEventHandler(sender As Object, e As PackageProgressEventArgs)
    'Define the event
    Public Event PackagerProgress As Packager.PackagerProgressEventHandler
#End Region

#Region " Packager.PackagerZipProgress event "
    'Defines the event handler delegate
    Public Delegate Sub PackagerZipProgressEventHandler(sender As Object, e As PackageZipProgressEventArgs)
    'Define the event
    Public Event PackagerZipProgress As Packager.PackagerZipProgressEventHandler
#End Region

#Region " Packager.PackageEnd event "
    'Defines the event handler delegate
    Public Delegate Sub PackageEndEventHandler(sender As Object, e As EventArgs)
    'Define the event
    Public Event PackageEnd As Packager.PackageEndEventHandler
#End Region

    ''' <summary>
    ''' Cancellation request flag. It is set by Cancel, by a PackagerProgress handler that sets
    ''' args.Cancel, or by OnPackageZipProgress. Each public Package* method resets it to False when
    ''' it starts. NotifyProgress and CreatePackageZipFile read it to abort the job.
    ''' </summary>
    Protected _cancelled As Boolean = False
    ''' <summary>
    ''' True only while a Package* call is running; each call sets it inside its Try and clears it
    ''' in the Finally. A second call on the same instance while it is True throws immediately, so
    ''' one instance runs one packaging job at a time.
    ''' </summary>
    Protected _active As Boolean = False

    Public Sub New()
        MyBase.New()
    End Sub


    ' The Cancel() method lets the caller stop an in-progress conversion.
    Public Sub Cancel()
        ' Only records the request. Work actually stops at the next NotifyProgress call whose type
        ' is neither FatalError nor End, because that call throws PackageCancelException.
        ' Cancellation therefore takes effect between steps, not in the middle of a file copy.
        _cancelled = True
    End Sub


    ' The Cancelled property returns the state of the _cancelled member.
    Public ReadOnly Property Cancelled As Boolean
        Get
            Return _cancelled
        End Get
    End Property


    ' The Active property returns the state of the _active member.
    Public ReadOnly Property Active As Boolean
        Get
            Return _active
        End Get
    End Property

#Region " Create Package CourseDescription Object "

    ''' <summary>
    ''' Builds a CourseDescription ready for packaging from optional parts. Every argument left as
    ''' Nothing keeps the constructor's default or an existing value. Collections that are supplied
    ''' are stored as the result of their Clone call, not as the passed objects. The project
    ''' properties always end up with "general", "media" and "export" sub-collections, and the
    ''' classification is recalculated last from the final map, lesson descriptions and properties.
    ''' </summary>
    Public Shared Function CreatePackagerCourseDescription(
     Optional title As String = Nothing,
     Optional identifier As String = Nothing,
     Optional map As CourseMap = Nothing,
     Optional descriptions As LessonDescriptionCollection = Nothing,
     Optional projectProperties As PersistedPropertiesCollection = Nothing,
     Optional mediaProperties As PersistedPropertiesCollection = Nothing,
     Optional exportProperties As PersistedPropertiesCollection = Nothing,
     Optional projectRoot As String = Nothing,
     Optional packageRootPath As String = Nothing,
     Optional mediaPath As String = Nothing) As CourseDescription
        ' The defaults "New Course" and "COURSE" survive only when title or identifier is Nothing.
        ' An empty string is not Nothing, so passing "" replaces the default with "".
        Dim result As New CourseDescription("New Course", "COURSE")
        With result
            If title IsNot Nothing Then .Title = title
            If identifier IsNot Nothing Then .Identifier = identifier
            If map IsNot Nothing Then .Map = CType(map.Clone, CourseMap)
            If descriptions IsNot Nothing Then .LessonDescriptions = CType(descriptions.Clone, LessonDescriptionCollection)
            ' ProjectProperties is always replaced, either by a fresh collection or by a clone.
            ' The With block below then makes sure the three sub-collections exist, so the
            ' GetPPC(...).SetString calls at the end of the block never run on a missing
            ' sub-collection.
            If projectProperties Is Nothing Then
                .ProjectProperties = New PersistedPropertiesCollection("ProjectProperties")
            Else
                .ProjectProperties = CType(projectProperties.Clone, PersistedPropertiesCollection)
            End If
            With .ProjectProperties
                If .GetPPC("general") Is Nothing Then .SetPPC("general", New PersistedPropertiesCollection("nothing"))
                ' A supplied mediaProperties replaces the whole "media" sub-collection. Without
                ' one, an existing "media" entry is kept as is, and an empty one is created only
                ' when it is missing.
                If mediaProperties IsNot Nothing Then
                    .SetPPC("media", CType(mediaProperties.Clone, PersistedPropertiesCollection))
                Else
                    If .GetPPC("media") Is Nothing _
                     Then .SetPPC("media", New PersistedPropertiesCollection("mediaAndReports"))
                End If
                If exportProperties IsNot Nothing Then
                    Dim exProps As PersistedPropertiesCollection = CType(exportProperties.Clone, PersistedPropertiesCollection)
                    ' When the new export settings lack GlossarySource, the value is carried over
                    ' from the current "export" sub-collection, or "" if there is none, so
                    ' replacing export settings does not drop the glossary source. For example, if
                    ' the current export holds GlossarySource "g.json" and the new one has no such
                    ' key, the new one receives "g.json".
                    If exProps.Contains("GlossarySource") = False Then
                        exProps.SetString("GlossarySource", .GetPPC("export", New PersistedPropertiesCollection("properties")).GetString("GlossarySource", ""))
                    End If
                    .SetPPC("export", exProps)
                Else
                    If .GetPPC("export") Is Nothing Then .SetPPC("export", New PersistedPropertiesCollection("export"))
                End If
                ' These three overrides run after the sub-collections are settled, so they win
                ' over any value in the cloned collections. Note the different tests: projectRoot
                ' and packageRootPath only check for Nothing, so "" overwrites the stored value,
                ' while mediaPath uses IsNullOrEmpty, so "" leaves the existing MediaPath
                ' untouched.
                If projectRoot IsNot Nothing Then .GetPPC("general").SetString("ProjectRoot", projectRoot)
                If packageRootPath IsNot Nothing Then .GetPPC("export").SetString("RootPath", packageRootPath)
                If String.IsNullOrEmpty(mediaPath) = False Then .GetPPC("media").SetString("MediaPath", mediaPath)
            End With
            ' Calculated after every property change above, so the classification reflects the
            ' final lesson list and settings. This line dereferences .Map and .LessonDescriptions.
            .Classification = ClassificationCalculator.CalculateClassification(.Map.ToCollection(.LessonDescriptions), .ProjectProperties)
        End With
        Return result
    End Function

#End Region

#Region " Package Unified Course "

    ''' <summary>
    ''' Packages every lesson-type lesson of the course into the course's single package root, then
    ''' writes one manifest built from all lesson detokenizers and one ZIP. Lessons that fail helper
    ''' validation are reported and skipped. Returns False on a parameter failure, a course-level
    ''' fatal error, cancellation or an unhandled exception. Otherwise it returns True, even if
    ''' individual lessons reported Error messages along the way.
    ''' </summary>
    Public Function PackageUnifiedCourse(course As CourseDescription,
                                         contentDB As Impression.DB.ContentDatabase,
                                         options As PackageOptions) As Boolean

        ' Thrown before the Try, so a rejected call neither clears _active nor raises PackageEnd
        ' for the job that is already running.
        If Me._active Then Throw New Exception("Packager is already active")
        Try

            Me._active = True
            Me._cancelled = False

            ' Raised inside the Try, so the Finally always pairs it with a PackageEnd, including
            ' on every early Return below.
            RaiseEvent PackageBegin(Me, New EventArgs)

            'Record the start time before we actually do anything
            Dim beginTime As DateTime = Now


            ' Collects each lesson helper that passed validation. The collection feeds
            ' CreateUnifiedManifest's detokenizers and the lesson count in the completion message.
            Dim helpers As New ArrayList
            ' A placeholder helper with an empty lesson ID. NotifyProgress raises PackagerProgress
            ' only when it receives a helper, so course-level messages need one before any real
            ' helper exists.
            Dim emptyHelper As New PackageHelper("")
            Dim courseHelper As PackageHelper = Nothing

            ' Make sure parameters are OK
            If ValidatePackageCourseParameters(emptyHelper, course, contentDB) = False Then
                ' The inner Try is needed because the Information notification throws
                ' PackageCancelException if a handler cancels on it. Either way the method returns
                ' False, and the specific validation failure has already been reported as
                ' FatalError.
                Try
                    NotifyProgress(emptyHelper,
                                   PackageProgressEventTypes.Information,
                                   "One or more parameters is invalid or missing.  Packaging stopped.")
                    Return False
                Catch ex As Exception
                    Return False
                End Try
            End If


            Try

                NotifyProgress(emptyHelper,
                               PackageProgressEventTypes.Begin,
                               String.Format("Packaging started on {0}", beginTime.ToString))

                NotifyProgress(emptyHelper,
                               PackageProgressEventTypes.Information,
                               String.Format("Packaging started on {0}", beginTime.ToString))

                NotifyProgress(emptyHelper,
                               PackageProgressEventTypes.BeginStage,
                               "Getting course data from first lesson")

                ' The helper for the first lesson-type lesson stands in for the whole course. Its
                ' PackageRootPath, manifest template, manifest filename and ZIP filename are the
                ' ones used for the unified output. The helpers list is passed in, but this call
                ' does not add the course helper to it.
                courseHelper = GetCourseHelper(emptyHelper, course, contentDB, helpers)
                If courseHelper Is Nothing Then
                    NotifyProgress(emptyHelper,
                                   PackageProgressEventTypes.FatalError,
                                   "Cannot get information for first lesson in package.  Packaging stopped.")
                    NotifyProgress(emptyHelper,
                                   PackageProgressEventTypes.End,
                                   "Packaging failed.")
                    Return False
                End If

                ' These course-level checks report FatalError followed by End. Neither type ever
                ' triggers the cancellation throw in NotifyProgress, so both messages always get
                ' through before the method returns False.
                If courseHelper.PackageRootPath = "" Then
                    NotifyProgress(emptyHelper,
                                   PackageProgressEventTypes.FatalError,
                                   "Package root path is empty.  Packaging stopped.")
                    NotifyProgress(emptyHelper,
                                   PackageProgressEventTypes.End,
                                   "Packaging failed.")
                    Return False
                End If

                If courseHelper.PackageRootPathValid = False Then
                    NotifyProgress(emptyHelper,
                                   PackageProgressEventTypes.FatalError,
                                   String.Format("Package root path '{0}' invalid.  Packaging stopped.", courseHelper.PackageRootPath))
                    NotifyProgress(emptyHelper,
                                   PackageProgressEventTypes.End,
                                   "Packaging failed.")
                    Return False
                End If

                NotifyProgress(courseHelper,
                               PackageProgressEventTypes.BeginStage,
                               "Preparing package root")

                ' Clearing does something only when the ClearRootBeforePackaging option is set, in
                ' which case the whole root directory is deleted. CreatePackageRootPath then
                ' recreates it, or simply confirms that it already exists.
                ClearPackageRootPath(courseHelper, options)
                If CreatePackageRootPath(courseHelper) = False Then
                    NotifyProgress(courseHelper,
                                   PackageProgressEventTypes.FatalError,
                                   String.Format("Package root path '{0}' could not be created.  Packaging stopped.", courseHelper.PackageRootPath))
                    NotifyProgress(courseHelper,
                                   PackageProgressEventTypes.End,
                                   "Packaging failed.")
                    Return False
                End If

                'Package each lesson
                Dim lessonID As String = GetFirstLessonTypeLessonID(course)

                Dim helper As PackageHelper = Nothing
                ' Walks lesson-type lessons in the map's linear order. GetNextLessonTypeLessonID
                ' returns "" after the last lesson, which ends the loop.
                Do While lessonID <> ""
                    ' Returns Nothing, after reporting an Error against the course helper, when
                    ' the lesson's helper cannot be built or its root path is empty or invalid.
                    ' The Package* steps below then exit at once on the Nothing helper. Their
                    ' closing End message is raised for no one, because NotifyProgress skips the
                    ' event when the helper is Nothing.
                    helper = GetValidatedLessonHelper(courseHelper, lessonID, course, contentDB)
                    If helper IsNot Nothing Then
                        helpers.Add(helper)

                        NotifyProgress(courseHelper,
                                       PackageProgressEventTypes.BeginStage,
                                       String.Format("Processing lesson {0}", helper.LessonTitle))
                        NotifyProgress(helper,
                                       PackageProgressEventTypes.Begin,
                                       String.Format("Package started for lesson '{0}' on {1}", helper.LessonTitle, Now.ToString))

                        ' Compared case-insensitively through ToLower. A mismatch only produces a
                        ' warning, and the lesson's files are still written under its own
                        ' PackageRootPath, not the course root.
                        If helper.PackageRootPath.ToLower <> courseHelper.PackageRootPath.ToLower Then
                            NotifyProgress(helper,
                                           PackageProgressEventTypes.Warning,
                                           PackagerWarningTypes.PackageRootMismatched,
                                           "The package root for the lesson does not match the root for the course.  Unexpected results may occur.")
                        End If
                    End If
                    ' The order matters. Data files run first because they load helper.Lesson, and
                    ' media packaging exits when Lesson is Nothing. Other files run before the
                    ' glossary because PackageLessonOtherFiles resets %OTHER_FILES_LIST% to "",
                    ' while PackageGlossaryFile appends to it.
                    PackageLessonDataFiles(helper, course, contentDB, options)
                    PackageLessonMediaFiles(helper, options)
                    PackageLessonOtherFiles(helper)
                    PackageLessonAdditionalFiles(helper)

                    PackageGlossaryFile(helper)

                    NotifyProgress(helper,
                                   PackageProgressEventTypes.End,
                                   "Lesson processing complete.")

                    helper = Nothing
                    ' Continues the search from this lesson ID, so map entries that are not
                    ' lesson-type lessons, or are missing from the descriptions, are skipped.
                    lessonID = GetNextLessonTypeLessonID(course, lessonID)
                Loop

                ' Runs after every lesson has filled its detokenizer tokens. It exits silently
                ' when the course helper has no manifest template or filename, or when no lesson
                ' passed validation.
                CreateUnifiedManifest(courseHelper, helpers)

                ' The package files are deleted only when the ZIP was actually created.
                ' CreatePackageZipFile returns False when zipping is turned off, the ZIP name is
                ' empty or invalid, or the zip step fails.
                If CreatePackageZipFile(courseHelper, options) Then
                    DeletePackageFilesAfterZip(courseHelper, options)
                End If

            Catch ex As PackageCancelException
                ' Reached when any notification runs while _cancelled is set, or when the zip step
                ' throws. These two messages are FatalError and End, which NotifyProgress never
                ' converts into another cancellation exception.
                NotifyProgress(emptyHelper,
                               PackageProgressEventTypes.FatalError,
                               "Packaging cancelled by user.")
                NotifyProgress(emptyHelper,
                               PackageProgressEventTypes.End,
                               "Packaging cancelled.")
                Return False

            Catch ex As Exception
                ' Any other exception from a step or from a progress handler ends the whole job.
                ' The exception itself is passed along in the event args.
                NotifyProgress(emptyHelper,
                               PackageProgressEventTypes.FatalError,
                               "Unhandled exception occurred while packaging.  Packaging stopped.",
                               ex)
                NotifyProgress(emptyHelper,
                               PackageProgressEventTypes.End,
                               "Packaging failed.")
                Return False
            End Try

            ' Send the informational message here, because if the form is cancelled we'll never get it.
            Try
                ' Elapsed time is the difference in ticks, at 100 ns per tick. A difference of
                ' 12,345,678,900 ticks, for example, formats as 00:20:34.5678900. helpers.Count
                ' counts lessons that passed validation, not lessons whose every step succeeded.
                Dim completeTime As DateTime = Now
                Dim packagingTimeSpan As New TimeSpan(completeTime.Ticks - beginTime.Ticks)

                NotifyProgress(emptyHelper,
                               PackageProgressEventTypes.Information,
                               String.Format("Packaging complete on {0} (packaged {1} lessons in {2}).", completeTime, helpers.Count, packagingTimeSpan))
            Catch ex As Exception
                'Do nothing
            End Try

            NotifyProgress(emptyHelper,
                           PackageProgressEventTypes.End,
                           "Packaging complete.")
            Return True

        Finally
            ' The Finally runs on every Return and exception path after the busy check. _active is
            ' cleared before PackageEnd is raised, so a PackageEnd handler may start a new job on
            ' this instance.
            Me._active = False
            RaiseEvent PackageEnd(Me, New EventArgs)
        End Try

    End Function


    ''' <summary>
    ''' Checks, in order, the course, the database, the project properties, an "export"
    ''' sub-collection with a non-blank RootPath, the lesson descriptions, the map, and at least one
    ''' lesson-type lesson. The first failure is reported as FatalError and the method returns
    ''' False.
    ''' </summary>
    Private Function ValidatePackageCourseParameters(helper As PackageHelper, course As CourseDescription, contentDB As Impression.DB.ContentDatabase) As Boolean

        If course Is Nothing Then
            NotifyProgress(helper, _
                           PackageProgressEventTypes.FatalError, _
                           "Course object not available.")
            Return False
        End If

        If contentDB Is Nothing Then
            NotifyProgress(helper, _
                           PackageProgressEventTypes.FatalError, _
                           "ContentDB not available.")
            Return False
        End If

        If course.ProjectProperties Is Nothing Then
            NotifyProgress(helper, _
                           PackageProgressEventTypes.FatalError, _
                           "Course object has no project properties.")
            Return False
        End If

        With course.ProjectProperties
            If .GetPPC("export") Is Nothing Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.FatalError, _
                               "Course project properties is missing export properties.")
                Return False
            End If
            ' The fallback collection passed to GetPPC is never used here, because a missing
            ' "export" entry already returned above. A RootPath holding only spaces fails the Trim
            ' test, just like an empty one.
            With .GetPPC("export", New PersistedPropertiesCollection("properties"))
                If .Contains("RootPath") = False Then
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.FatalError, _
                                   "Course export root path is missing.")
                    Return False
                End If
                If .GetString("RootPath", "").Trim = "" Then
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.FatalError, _
                                   "Course export root path is empty.")
                    Return False
                End If
            End With
        End With

        If course.LessonDescriptions Is Nothing Then
            NotifyProgress(helper, _
                           PackageProgressEventTypes.FatalError, _
                           "Lesson descriptions not available.")
            Return False
        End If

        If course.Map Is Nothing Then
            NotifyProgress(helper, _
                           PackageProgressEventTypes.FatalError, _
                           "CourseMap not available.")
            Return False
        End If

        ' Must stay after the map and description checks, because GetFirstLessonTypeLessonID
        ' dereferences both without testing for Nothing.
        If GetFirstLessonTypeLessonID(course) = "" Then
            NotifyProgress(helper, _
                           PackageProgressEventTypes.FatalError, _
                           "No lesson content listed in course map.")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes a single manifest for all packaged lessons, using the course helper's template and
    ''' file location. It exits without any message when there is no helper, no template, no
    ''' manifest filename or no lesson helpers. Write failures are reported as Error, so zipping
    ''' still goes ahead.
    ''' </summary>
    Private Sub CreateUnifiedManifest(helper As PackageHelper, helpers As ArrayList)

        If helper Is Nothing Then Exit Sub
        If helper.ManifestTemplate = "" Then Exit Sub
        If helper.ManifestFilename = "" Then Exit Sub
        If helpers Is Nothing OrElse helpers.Count = 0 _
         Then Exit Sub

        With helper
            NotifyProgress(helper,
                           PackageProgressEventTypes.BeginStage,
                           "Generating manifest")

            NotifyProgress(helper,
                           PackageProgressEventTypes.Information,
                           "Creating unified manifest")

            Dim manifestSuccess As Boolean = False

            Try
                ' GetDetokenizers returns the detokenizers in the same order as helpers, which is
                ' the map order of the packaged lessons.
                Dim manifest As String = _
                 ManifestGenerator.GenerateUnifiedManifest(.ManifestTemplate, GetDetokenizers(helpers))
                ' The manifest directory is created first so that WriteTextFile can open the file.
                ' Creating a directory that already exists is not an error.
                My.Computer.FileSystem.CreateDirectory(.ManifestFullPath)
                WriteTextFile(.ManifestFullName, manifest)
                manifestSuccess = True
            Catch ex As Exception
                NotifyProgress(helper,
                               PackageProgressEventTypes.Error,
                               "Error creating unified manifest.",
                               ex)
            End Try

            If manifestSuccess = True _
             Then NotifyProgress(helper,
                                 PackageProgressEventTypes.Information,
                                 "Manifest creation complete.")
        End With

    End Sub

#End Region

#Region " Package Individual Lesson "

    ''' <summary>
    ''' Packages one lesson by ID into its own package root, with its own manifest, metadata and
    ''' optional ZIP. The lesson does not have to appear in the course's lesson descriptions; if it
    ''' doesn't, only a warning is issued. It uses the same busy guard, start and end events, and
    ''' cancellation handling as the course methods.
    ''' </summary>
    Public Function PackageLesson(lessonID As String,
                                  course As CourseDescription,
                                  contentDB As Impression.DB.ContentDatabase,
                                  options As PackageOptions) As Boolean

        If Me._active Then Throw New Exception("Packager is already active")

        Try
            Me._active = True
            Me._cancelled = False

            RaiseEvent PackageBegin(Me, New EventArgs)

            'Record the start time before we actually do anything
            Dim beginTime As DateTime = Now

            ' The placeholder carries the requested lesson ID, so even messages raised before a
            ' real helper exists are tagged with that lesson.
            Dim emptyHelper As New PackageHelper(lessonID)
            Dim helper As PackageHelper = Nothing
            ' Make sure parameters are OK
            If ValidatePackageLessonParameters(emptyHelper, lessonID, course, contentDB) = False Then
                Try
                    NotifyProgress(emptyHelper, _
                                   PackageProgressEventTypes.Information, _
                                   "One or more parameters is invalid or missing.  Packaging stopped.")
                    Return False
                Catch ex As Exception
                    Return False
                End Try
            End If

            Try
                ' Built directly with GetLessonHelper, so the empty-root and invalid-root checks
                ' that GetValidatedLessonHelper performs are not applied. Only root creation below
                ' can stop the job.
                helper = GetLessonHelper(lessonID, course, contentDB)
                If helper IsNot Nothing Then
                    If course.LessonDescriptions Is Nothing Then
                        NotifyProgress(helper,
                                       PackageProgressEventTypes.Warning,
                                       PackagerWarningTypes.LessonNotMapped,
                                       "Course descriptions are not available.  Unexpected results may occur.")
                    Else
                        If course.LessonDescriptions.Contains(lessonID) = False _
                           Then NotifyProgress(helper,
                                               PackageProgressEventTypes.Warning,
                                               PackagerWarningTypes.LessonNotMapped,
                                               "Lesson is not mapped.  Unexpected results may occur.")
                    End If
                Else
                    ' GetLessonHelper has already reported why the helper could not be built; this
                    ' line only adds the closing End message.
                    NotifyProgress(emptyHelper,
                                   PackageProgressEventTypes.End,
                                   "Packaging failed.")
                    Return False
                End If

                NotifyProgress(helper,
                               PackageProgressEventTypes.Begin,
                               String.Format("Package started for lesson '{0}' on {1}", helper.LessonTitle, beginTime))

                ' When ClearRootBeforePackaging is set, the lesson's root directory is deleted and
                ' then recreated before any files are written.
                ClearPackageRootPath(helper, options)
                If CreatePackageRootPath(helper) = False Then
                    NotifyProgress(helper,
                                   PackageProgressEventTypes.FatalError,
                                   "Cannot create package root path.  Packaging stopped.")
                    NotifyProgress(helper,
                                   PackageProgressEventTypes.End,
                                   "Packaging failed.")
                    Return False
                End If

                'Package lesson files, media, other, & additional files, and manifest
                PackageLessonDataFiles(helper, course, contentDB, options)
                ' Same fixed order as the course loop. Data files must load helper.Lesson before
                ' media, and the other-files step must reset its list before the glossary step
                ' appends to it.
                PackageLessonMediaFiles(helper, options)
                PackageLessonOtherFiles(helper)
                PackageLessonAdditionalFiles(helper)

                PackageGlossaryFile(helper)

                ' The manifest, and then the metadata, are generated from the detokenizer tokens
                ' that the file steps above have just filled, so both must come after them.
                CreateManifest(helper)

                'Create package metadata
                CreateMetadata(helper)

                ' Files are deleted only after a successful ZIP and only when DeleteZipSourceFiles
                ' is set; DeletePackageFilesAfterZip applies further checks of its own.
                If CreatePackageZipFile(helper, options) Then
                    DeletePackageFilesAfterZip(helper, options)
                End If


            Catch ex As PackageCancelException
                NotifyProgress(emptyHelper, _
                               PackageProgressEventTypes.FatalError, _
                               "Packaging cancelled by user.")
                NotifyProgress(emptyHelper, _
                               PackageProgressEventTypes.End, _
                               "Packaging cancelled.")
                Return False

            Catch ex As Exception
                NotifyProgress(emptyHelper, _
                               PackageProgressEventTypes.FatalError, _
                               "Unhandled exception occurred while packaging.  Packaging stopped.", _
                               ex)
                NotifyProgress(emptyHelper, _
                               PackageProgressEventTypes.End, _
                               "Packaging failed.")
                Return False
            End Try

            ' Send the informational message here, because if the form is cancelled we'll never get it.
            Try
                Dim completeTime As DateTime = Now

                NotifyProgress(emptyHelper, _
                               PackageProgressEventTypes.Information, _
                               String.Format("Packaging complete on {0}.", completeTime))
            Catch ex As Exception
                'Do nothing
            End Try

            NotifyProgress(emptyHelper, _
                           PackageProgressEventTypes.End, _
                           "Packaging complete.")
            Return True

        Finally
            Me._active = False
            RaiseEvent PackageEnd(Me, New EventArgs)
        End Try

    End Function

#End Region

#Region " Package Course "

    ''' <summary>
    ''' Packages each lesson-type lesson of the course as an independent package, each with its own
    ''' root, manifest, metadata and ZIP. A lesson whose root cannot be created is skipped and the
    ''' loop moves on. Unlike PackageUnifiedCourse, the course helper's root path is neither
    ''' validated nor created, and no course-level manifest is written.
    ''' </summary>
    Public Function PackageCourse(course As CourseDescription, _
                                  contentDB As Impression.DB.ContentDatabase, _
                                  options As PackageOptions) As Boolean

        If Me._active Then Throw New Exception("Packager is already active")

        Try

            Me._active = True
            Me._cancelled = False

            RaiseEvent PackageBegin(Me, New EventArgs)

            'Record the start time before we actually do anything
            Dim beginTime As DateTime = Now

            Dim helpers As New ArrayList
            Dim emptyHelper As New PackageHelper("")
            Dim courseHelper As PackageHelper = Nothing

            ' Make sure parameters are OK
            If ValidatePackageCourseParameters(emptyHelper, course, contentDB) = False Then
                Try
                    NotifyProgress(emptyHelper, _
                                   PackageProgressEventTypes.Information, _
                                   "One or more parameters is invalid or missing.  Packaging stopped.")
                    Return False
                Catch ex As Exception
                    Return False
                End Try
            End If

            Try

                NotifyProgress(emptyHelper, _
                               PackageProgressEventTypes.Begin, _
                               String.Format("Packaging started on {0}", beginTime))

                NotifyProgress(emptyHelper, _
                               PackageProgressEventTypes.Information, _
                               String.Format("Packaging started on {0}", beginTime))

                ' Here the course helper serves only as the target for lesson-level error and
                ' progress messages raised by GetValidatedLessonHelper.
                courseHelper = GetCourseHelper(emptyHelper, course, contentDB, helpers)
                If courseHelper Is Nothing Then
                    NotifyProgress(emptyHelper, _
                                   PackageProgressEventTypes.FatalError, _
                                   "Cannot get information for first lesson in package.  Packaging stopped.")
                    NotifyProgress(emptyHelper, _
                                   PackageProgressEventTypes.End, _
                                   "Packaging failed.")
                    Return False
                End If

                'Package each lesson
                Dim lessonID As String = GetFirstLessonTypeLessonID(course)

                Dim helper As PackageHelper = Nothing
                Do While lessonID <> ""
                    ' Returns Nothing, with an Error message already sent, when the lesson cannot
                    ' be packaged. The loop still runs the steps below for that lesson.
                    helper = GetValidatedLessonHelper(courseHelper, lessonID, course, contentDB)
                    If helper IsNot Nothing Then
                        helpers.Add(helper)

                        NotifyProgress(courseHelper,
                                       PackageProgressEventTypes.BeginStage,
                                       String.Format("Processing lesson {0}", helper.LessonTitle))
                        NotifyProgress(helper, _
                                       PackageProgressEventTypes.Begin, _
                                       String.Format("Package started for lesson '{0}' on {1}", helper.LessonTitle, Now))
                    End If

                    ' With a Nothing helper, clearing exits at once and CreatePackageRootPath
                    ' returns False, so the lesson falls into the skip branch. Its messages raise
                    ' no event, but they still trigger the cancellation check.
                    ClearPackageRootPath(helper, options)
                    If CreatePackageRootPath(helper) = False Then
                        NotifyProgress(helper,
                                       PackageProgressEventTypes.Information,
                                       "This lesson will be skipped.")
                    Else
                        'Package lesson files, media, other, & additional files, and manifest
                        PackageLessonDataFiles(helper, course, contentDB, options)
                        PackageLessonMediaFiles(helper, options)
                        PackageLessonOtherFiles(helper)
                        PackageLessonAdditionalFiles(helper)

                        PackageGlossaryFile(helper)

                        CreateManifest(helper)

                        CreateMetadata(helper)

                        'Create this lesson's .ZIP file.  Here, we delete each lesson's package root path
                        'after it has been packaged (created a .ZIP file for it) to avoid having an enormous
                        'amount of data tied up in just one routine.
                        If CreatePackageZipFile(helper, options) Then
                            ' Removing each lesson's root right after zipping keeps at most one
                            ' unzipped lesson on disk at a time, provided DeleteZipSourceFiles is
                            ' set.
                            DeletePackageFilesAfterZip(helper, options)
                        End If
                    End If

                    ' An End message never triggers the cancellation throw, so it always
                    ' completes. A cancel requested here takes effect at the next lesson's first
                    ' notification.
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.End, _
                                   "Lesson processing complete.")
                    helper = Nothing
                    lessonID = GetNextLessonTypeLessonID(course, lessonID)
                Loop

            Catch ex As PackageCancelException
                NotifyProgress(emptyHelper, _
                               PackageProgressEventTypes.FatalError, _
                               "Packaging cancelled by user.")
                NotifyProgress(emptyHelper, _
                               PackageProgressEventTypes.End, _
                               "Packaging cancelled.")
                Return False

            Catch ex As Exception
                NotifyProgress(emptyHelper, _
                               PackageProgressEventTypes.FatalError, _
                               "Unhandled exception occurred while packaging.  Packaging stopped.", _
                               ex)
                NotifyProgress(emptyHelper, _
                               PackageProgressEventTypes.End, _
                               "Packaging failed.")
                Return False
            End Try

            ' Send the informational message here, because if the form is cancelled we'll never get it.
            Try
                Dim completeTime As DateTime = Now
                Dim packagingTimeSpan As New TimeSpan(completeTime.Ticks - beginTime.Ticks)

                NotifyProgress(emptyHelper, _
                               PackageProgressEventTypes.Information, _
                               String.Format("Packaging complete on {0} (packaged {1} lessons in {2}).", completeTime, helpers.Count, packagingTimeSpan))
            Catch ex As Exception
                'Do nothing
            End Try

            NotifyProgress(emptyHelper, _
                           PackageProgressEventTypes.End, _
                           "Packaging complete.")
            Return True

        Finally
            Me._active = False
            RaiseEvent PackageEnd(Me, New EventArgs)
        End Try

    End Function

#End Region

#Region " Validation of Pre-Conditions "

    ''' <summary>
    ''' Checks that the lesson ID is not empty, then the course, the database, the project
    ''' properties, and a non-blank export RootPath. It never inspects the map or the lesson
    ''' descriptions, so an unmapped lesson can still pass.
    ''' </summary>
    Private Function ValidatePackageLessonParameters(helper As PackageHelper, _
                                                     lessonID As String, _
                                                     course As CourseDescription, _
                                                     contentDB As Impression.DB.ContentDatabase) As Boolean
        'This routine ensures all pre-conditions are met in order to package
        'the lesson
        If lessonID Is Nothing OrElse lessonID = "" Then
            NotifyProgress(helper, _
                           PackageProgressEventTypes.FatalError, _
                           "LessonID not specified.")
            Return False
        End If

        If course Is Nothing Then
            NotifyProgress(helper, _
                           PackageProgressEventTypes.FatalError, _
                           "Course object not available.")
            Return False
        End If

        If contentDB Is Nothing Then
            NotifyProgress(helper, _
                           PackageProgressEventTypes.FatalError, _
                           "ContentDB not available.")
            Return False
        End If

        If course.ProjectProperties Is Nothing Then
            NotifyProgress(helper, _
                           PackageProgressEventTypes.FatalError, _
                           "Course object has no project properties.")
            Return False
        End If

        With course.ProjectProperties
            If .GetPPC("export") Is Nothing Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.FatalError, _
                               "Course project properties is missing export properties.")
                Return False
            End If
            With .GetPPC("export", New PersistedPropertiesCollection("properties"))
                If .Contains("RootPath") = False Then
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.FatalError, _
                                   "Course export root path is missing.")
                    Return False
                End If
                If .GetString("RootPath", "").Trim() = "" Then
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.FatalError, _
                                   "Course export root path is empty.")
                    Return False
                End If
            End With
        End With

        Return True
    End Function

    ''' <summary>
    ''' Builds a lesson helper and accepts it only if its PackageRootPath is non-empty and
    ''' PackageRootPathValid is True. Each rejection is reported as Error against the course helper,
    ''' not the lesson, so the course loop keeps going. If any argument is Nothing, it returns
    ''' Nothing without a message.
    ''' </summary>
    Private Function GetValidatedLessonHelper(courseHelper As PackageHelper, lessonID As String, course As CourseDescription, contentDB As Impression.DB.ContentDatabase) As PackageHelper
        If courseHelper Is Nothing _
         OrElse course Is Nothing _
         OrElse contentDB Is Nothing _
         Then Return Nothing
        Dim helper As PackageHelper = GetLessonHelper(lessonID, course, contentDB)
        helper = GetLessonHelper(lessonID, course, contentDB)
        ' Detailed error handling for helper object
        If helper Is Nothing Then
            NotifyProgress(courseHelper,
                           PackageProgressEventTypes.Error,
                           String.Format("Unable to get helper object for lesson '{0}'.  This lesson will not be packaged.", GetLessonTitle(course, lessonID)))
            Return Nothing
        End If

        ' An empty root and an invalid root are reported separately, so the message tells the user
        ' which one to fix in the lesson's settings.
        If helper.PackageRootPath = "" Then
            NotifyProgress(courseHelper,
                           PackageProgressEventTypes.Error,
                           String.Format("Package root path for lesson '{0}' is empty.  This lesson will not be packaged.", helper.LessonTitle))
            Return Nothing
        End If

        If helper.PackageRootPathValid = False Then
            NotifyProgress(courseHelper,
                           PackageProgressEventTypes.Error,
                           String.Format("Package root path for lesson '{0}' is invalid.  This lesson will not be packaged.", helper.LessonTitle))
            Return Nothing
        End If

        Return helper
    End Function

#End Region

#Region " Lesson Files Package Block "

    ''' <summary>
    ''' Loads the lesson from the content database and stamps it with exported and packaged user and
    ''' time. It then optimizes the lesson and saves the output XML under the lesson data path,
    ''' recording its href in %LESSON_DATA_LIST%. It can also write lesson.js, and it copies the
    ''' four stamps back into the database. Failing to load the lesson ends the method early and
    ''' leaves helper.Lesson without a value, which also makes the media step skip.
    ''' </summary>
    Private Sub PackageLessonDataFiles(helper As PackageHelper,
                                       course As CourseDescription,
                                       contentDB As Impression.DB.ContentDatabase,
                                       options As PackageOptions)

        If helper Is Nothing Then Exit Sub
        If course Is Nothing Then Exit Sub
        If contentDB Is Nothing Then Exit Sub

        Dim doneWithLesson As Boolean = False

        With helper

            NotifyProgress(helper,
                           PackageProgressEventTypes.BeginStage,
                           "Processing lesson data")

            ' The token is cleared first so that any early exit or failed save leaves an empty
            ' data list, never an entry from a previous run.
            .Detokenizer.Tokens.SetString("%LESSON_DATA_LIST%", "")

            'Get lesson data from the content database
            NotifyProgress(helper,
                           PackageProgressEventTypes.Information,
                           String.Format("Retrieving lesson data from content database {0}", contentDB.Title))
            Try
                .Lesson = contentDB.Lessons.GetLesson(.LessonID)

                If .Lesson IsNot Nothing Then
                    ' The stamps are written to the lesson's own properties so that they appear in
                    ' the saved XML. They are then read back when the database is updated below.
                    .Lesson.Properties.SetString("ExportedBy", contentDB.CurrentUser)
                    .Lesson.Properties.SetString("ExportedDate", Now.ToString)
                    .Lesson.Properties.SetString("PackagedBy", contentDB.CurrentUser)
                    .Lesson.Properties.SetString("PackagedDate", Now.ToString)
                Else
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.Error, _
                                   "Unable to retrieve the lesson object.  This lesson will not be packaged.")
                    Exit Sub
                End If

            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error creating the lesson object.  This lesson will not be packaged.", _
                               ex)
                Exit Sub
            End Try


            'Remove unwanted items (empty content, hidden sections, etc)
            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "Optimizing lesson data")

            Try
                ' Optimization failures are reported as Error only. The lesson is then saved in
                ' whatever state the optimizer left it.
                Optimizer.OptimizeLesson(.Lesson, .OptimizeFlags, course.ProjectProperties)

            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error optimizing the lesson data.", _
                               ex)
            End Try

            'Save lesson data file
            If .LessonFilename = "" Then
                ' Both checks below run independently, and either one only skips the XML save. The
                ' lesson.js output and the database update further down still happen.
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Information, _
                               "Lesson filename is empty. Lesson XML file will not be created.")
                doneWithLesson = True
            End If

            If modGeneric.PathnameValid(.LessonDataFullPath) = False Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               String.Format("Lesson data path '{0}' invalid. Lesson XML file will not be created.", .LessonDataFullPath))
                doneWithLesson = True
            End If

            If doneWithLesson = False Then

                Dim lessonDataPathCreated As Boolean = False
                Dim lessonDataFilePathValid As Boolean = True

                ' An existing directory counts as usable, and is reused without being cleared.
                If My.Computer.FileSystem.DirectoryExists(.LessonDataFullPath) Then
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.Information, _
                                   "Lesson data path already exists.")
                    lessonDataFilePathValid = True
                Else
                    Try
                        'Create lesson data path
                        My.Computer.FileSystem.CreateDirectory(.LessonDataFullPath)
                        lessonDataPathCreated = True

                    Catch ex As Exception
                        NotifyProgress(helper, _
                                       PackageProgressEventTypes.Error, _
                                       String.Format("Error creating lesson data path '{0}'. Lesson XML file will not be created.", .LessonDataFullPath), _
                                       ex)
                        lessonDataFilePathValid = False
                    End Try
                End If

                If lessonDataPathCreated Then NotifyProgress(helper, _
                                                             PackageProgressEventTypes.Information, _
                                                             String.Format("Lesson data path '{0}' created.", .LessonDataFullPath))

                If lessonDataFilePathValid Then
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.Information, _
                                   "Saving lesson data file")

                    Dim saveLessonXMLSuccess As Boolean = False

                    Try
                        ' Save the lesson (using the modified output version of the lesson)
                        Dim doc As New System.Xml.XmlDocument
                        ' The path is joined by plain concatenation, so LessonDataFullPath has to
                        ' end with a directory separator for the file to land inside that
                        ' directory.
                        doc.LoadXml(XmlFormatter.GetFormattedXml(.OutputLesson, .OutputFlags).OuterXml)
                        doc.Save(.LessonDataFullPath & .LessonFilename)
                        ' The relative path is normalised to forward slashes with a trailing
                        ' slash, unless it is empty. For example, "data\xml" becomes "data/xml/",
                        ' while "" stays "" so the href is just the filename.
                        .LessonDataRelativePath = .LessonDataRelativePath.Replace("\", "/")
                        If .LessonDataRelativePath.EndsWith("/") = False AndAlso .LessonDataRelativePath <> "" Then
                            .LessonDataRelativePath &= "/"
                        End If
                        .Detokenizer.Tokens.SetString("%LESSON_DATA_LIST%", modGeneric.GetXMLFileHrefString(.LessonDataRelativePath, .LessonFilename))
                        saveLessonXMLSuccess = True

                    Catch ex As Exception
                        NotifyProgress(helper, _
                                       PackageProgressEventTypes.Error, _
                                       "Error while saving lesson data file", _
                                       ex)
                        ' On a failed save the token is reset again, so the manifest will not list
                        ' a file that was never written.
                        .Detokenizer.Tokens.SetString("%LESSON_DATA_LIST%", "")

                    End Try

                    If saveLessonXMLSuccess Then NotifyProgress(helper, _
                                                                PackageProgressEventTypes.Information, _
                                                                String.Format("Lesson data saved as {0}", .LessonFilename))

                End If
            End If

            ' Create lesson.js if requested
            If .CreateLessonJs Then
                ' lesson.js is written to the package root, not to the lesson data path, and is
                ' not added to any of the file-list tokens.
                NotifyProgress(helper,
                               PackageProgressEventTypes.Information,
                               "Saving lesson.js data file")
                Try
                    ' Serialize lesson to Json
                    Dim lessonJson As String = .OutputLesson.ToJsonString(True)

                    ' Wrap as JavaScript variable
                    Dim outputString As String = "var lessonData = " & lessonJson & ";" & System.Environment.NewLine

                    ' Write out the lesson.js file
                    Dim filename As String = System.IO.Path.Combine(.PackageRootPath, "lesson.js")
                    ' Overwrites any existing file (append is False). UTF8Encoding(False) writes
                    ' no byte-order mark. The contents are "var lessonData = " followed by the
                    ' lesson JSON, a semicolon and a newline.
                    My.Computer.FileSystem.WriteAllText(filename, outputString, False, New Text.UTF8Encoding(False))
                    NotifyProgress(helper,
                                   PackageProgressEventTypes.Information,
                                   "Lesson data script saved as lesson.js")
                Catch ex As Exception
                    NotifyProgress(helper,
                                   PackageProgressEventTypes.Error,
                                   "Error while saving lesson.js data file",
                                   ex)
                End Try
            End If

            'Update information in the database
            '(means updating the database table in column Properties)
            If (options And PackageOptions.DontUpdateDatabase) <> PackageOptions.DontUpdateDatabase Then
                ' Runs unless the DontUpdateDatabase bit is set in options. At this point .Lesson
                ' is known to exist, because a missing lesson exited the method earlier.
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Information, _
                               "Updating database")

                Dim updateDatabaseSuccess As Boolean = False

                Try

                    ' Reads the current stored properties and overwrites only the four stamp keys,
                    ' so every other stored property is kept. Each stamp falls back to the current
                    ' user or time if the lesson lacks it.
                    Dim dbProperties As PersistedPropertiesCollection = _
                     contentDB.Lessons.GetProperties(.LessonID)
                    With .Lesson.Properties
                        dbProperties.SetString("ExportedBy", .GetString("ExportedBy", contentDB.CurrentUser))
                        dbProperties.SetString("ExportedDate", .GetString("ExportedDate", Now.ToString))
                        dbProperties.SetString("PackagedBy", .GetString("PackagedBy", contentDB.CurrentUser))
                        dbProperties.SetString("PackagedDate", .GetString("PackagedDate", Now.ToString))
                    End With
                    contentDB.Lessons.SaveProperties(.LessonID, dbProperties)
                    updateDatabaseSuccess = True

                Catch ex As Exception
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.Error, _
                                   "Error updating database.", _
                                   ex)

                End Try

                If updateDatabaseSuccess = True Then
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.Information, _
                                   "Database update complete.")
                End If
            End If

        End With

    End Sub

    ''' <summary>
    ''' Copies the media files that the loaded lesson references from the media source path into the
    ''' lesson media path, and records them in %LESSON_MEDIA_LIST%. It does nothing when there is no
    ''' helper or no loaded lesson.
    ''' </summary>
    Private Sub PackageLessonMediaFiles(helper As PackageHelper, options As PackageOptions)

        If helper Is Nothing Then Exit Sub
        If helper.Lesson Is Nothing Then Exit Sub

        With helper

            NotifyProgress(helper, _
                           PackageProgressEventTypes.BeginStage, _
                           "Processing lesson media")

            ' Cleared before the option and path checks, so every early exit below leaves an empty
            ' media list in the manifest.
            .Detokenizer.Tokens.SetString("%LESSON_MEDIA_LIST%", "")

            Dim mediaPackager As New MediaAssetPackager
            ' Any set DontPackageMedia bit skips the rest of the media step.
            If (options And PackageOptions.DontPackageMedia) <> 0 Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Information, _
                               "Skipping media packaging")
                Exit Sub
            End If

            'Confirm path
            If .MediaSourcePath.Trim = "" Then
                ' A blank media source is only a warning, because a lesson may simply have no
                ' media folder. Invalid or missing source paths are reported as Error.
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Warning, PackagerWarningTypes.PathEmpty, _
                               "Media source path empty.  No files will be copied.")
                Exit Sub
            End If
            If modGeneric.PathnameValid(.MediaSourcePath) = False Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               String.Format("Media source path '{0}' invalid.  No files will be copied.", .MediaSourcePath))
                Exit Sub
            End If
            If My.Computer.FileSystem.DirectoryExists(.MediaSourcePath) = False Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               String.Format("Media source path '{0}' not found.  No files will be copied.", .MediaSourcePath))
                Exit Sub
            End If
            If modGeneric.PathnameValid(.LessonMediaFullPath) = False Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               String.Format("Media path '{0}' is invalid.  No files will be copied", .LessonMediaFullPath))
            End If

            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "Building media asset list")
            Try
                ' Parsing the lesson against the source path fills the MediaAssets, MissingAssets
                ' and CopyAssets collections that the branches below inspect.
                mediaPackager.ParseMediaAssets(.Lesson, .MediaSourcePath)
            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error parsing media assets.", _
                               ex)
                Exit Sub
            End Try

            'Copy media files to assets directory
            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           String.Format("{0} media assets identified.", mediaPackager.MediaAssets.Count))

            ' The early exits for zero assets or zero copyable assets apply only when nothing is
            ' missing. With missing assets, the warning is issued and copying proceeds anyway. For
            ' example, 10 assets with 2 missing gives "2 media assets missing." and then a copy of
            ' the rest. 0 assets with 0 missing exits here.
            If mediaPackager.MissingAssets.Count > 0 Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Warning, PackagerWarningTypes.MediaFilesMissing, _
                               String.Format("{0} media assets missing.", mediaPackager.MissingAssets.Count))
            Else
                If mediaPackager.MediaAssets.Count = 0 Then
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.Information, _
                                   "No media assets identified.")
                    Exit Sub
                ElseIf mediaPackager.CopyAssets.Count = 0 Then
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.Information, _
                                   "No media assets available to copy.")
                    Exit Sub
                End If
            End If

            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "Copying media assets")
            Try
                ' Cancelling the copy (OperationCanceledException) is reported as Error and does
                ' not set _cancelled, so the job continues with the next step. Only a cancel
                ' raised through the progress events stops the whole job.
                mediaPackager.CopyMediaAssets(.MediaSourcePath, _
                                              .LessonMediaFullPath)
            Catch ex As OperationCanceledException
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Copy media assets operation cancelled by user.")
            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error copying media assets.", _
                               ex)
            End Try

            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "Building media asset list")
            Try
                ' The list is built even after a copy error. Hrefs are relative to
                ' LessonMediaRelativePath.
                .Detokenizer.Tokens.SetString("%LESSON_MEDIA_LIST%", mediaPackager.GetMediaAssetListXMLString(.LessonMediaRelativePath))
            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error building media asset list.", _
                               ex)
            End Try

        End With
    End Sub

    Private Sub PackageGlossaryFile(helper As PackageHelper)

        If helper Is Nothing Then Exit Sub
        If String.IsNullOrWhiteSpace(helper.GlossarySourcePath) Then Exit Sub

        NotifyProgress(helper, PackageProgressEventTypes.BeginStage, "Copying glossary file")

        Try

            ' The destination name is fixed, whatever the source file is called.
            Dim destinationPath As String = System.IO.Path.Combine(
                helper.OtherFilesFullPath, "glossary", "glossary.json")

            ' Creates the glossary folder, and any missing parent folders, before the copy. The
            ' call does nothing if they already exist.
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(destinationPath))
            System.IO.File.Copy(helper.GlossarySourcePath, destinationPath, True)

            ' Add reference to other files list
            Dim fullPath As String = modGeneric.WebifyPath(
                modGeneric.DenormalizePath(modGeneric.CombinePaths(helper.OtherFilesRelativePath, "glossary/glossary.json")))
            Dim hrefText As String = "href=""" & System.Security.SecurityElement.Escape(fullPath) & """"
            Dim otherFilesList As String = helper.Detokenizer.Tokens.GetString("%OTHER_FILES_LIST%", "")
            ' Checked case-insensitively against the current list, so the entry is added only
            ' once, even if the step runs again or the list already holds the same href.
            If otherFilesList.IndexOf(hrefText, StringComparison.OrdinalIgnoreCase) < 0 Then
                helper.Detokenizer.Tokens.SetString("%OTHER_FILES_LIST%",
                    otherFilesList & Environment.NewLine & "<file " & hrefText & "/>")
            End If

        Catch cancelX As PackageCancelException
            ' Rethrown so that a cancellation reaches the public method instead of being
            ' downgraded to an Error by the general catch below.
            Throw

        Catch ex As Exception
            NotifyProgress(helper, PackageProgressEventTypes.Error, "Error copying glossary file.", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Copies every file found under the lesson's other-files source into the package and records
    ''' them in %OTHER_FILES_LIST%. Missing, invalid or empty sources end the step after a message.
    ''' Copy failures are reported as Error, and the list is still built.
    ''' </summary>
    Private Sub PackageLessonOtherFiles(helper As PackageHelper)

        If helper Is Nothing Then Exit Sub

        With helper

            NotifyProgress(helper, _
                           PackageProgressEventTypes.BeginStage, _
                           "Processing other files")

            ' Reset first, so every early exit leaves an empty list. PackageGlossaryFile relies on
            ' this reset happening before it appends.
            .Detokenizer.Tokens.SetString("%OTHER_FILES_LIST%", "")

            Dim otherFilesPackager As New OtherFilesPackager

            'Confirm path
            If .OtherFilesSourcePath = "" Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Information, _
                               "Other files source path is empty.  No files will be copied.")
                Exit Sub
            End If
            If modGeneric.PathnameValid(.OtherFilesSourcePath) = False Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               String.Format("Other files source path '{0}' invalid.  No files will be copied.", .OtherFilesSourcePath))
                Exit Sub
            End If
            If My.Computer.FileSystem.DirectoryExists(.OtherFilesSourcePath) = False Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               String.Format("Other files source path '{0}' not found.  No files will be copied.", .OtherFilesSourcePath))
                Exit Sub
            End If
            If modGeneric.PathnameValid(.OtherFilesFullPath) = False Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               String.Format("Other files path '{0}' is invalid.  No files will be copied", .OtherFilesFullPath))
                Exit Sub
            End If

            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "Building other files list")
            Try
                ' Parsing scans the source folder. A folder that contains no files ends the step
                ' with an Information message, not an error.
                otherFilesPackager.ParseOtherFiles(.OtherFilesSourcePath)
            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error parsing other files.", _
                               ex)
                Exit Sub
            End Try
            If otherFilesPackager.SourcePathFileCount = 0 Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Information, _
                               "Other files source path does not contain any files.")
                Exit Sub
            End If

            'Copy other files to other files directory
            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           String.Format("{0} other files found.", _
                                         otherFilesPackager.SourcePathFileCount))
            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "Copying other files")
            Try
                ' The destination is given as the package root plus the relative path, while the
                ' validation above checks the combined OtherFilesFullPath. Both are expected to
                ' point to the same place.
                otherFilesPackager.CopyOtherFiles(.PackageRootPath, _
                                                  .OtherFilesRelativePath)
            Catch ex As OperationCanceledException
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Copy other files operation cancelled by user.")
            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error copying other files.", _
                               ex)
            End Try

            'Create string list of other files added
            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "Building other files list")
            Try
                ' Hrefs in the list are relative to OtherFilesRelativePath, matching where the
                ' files were copied inside the package root.
                .Detokenizer.Tokens.SetString("%OTHER_FILES_LIST%", otherFilesPackager.GetOtherFilesListXMLString(.OtherFilesRelativePath))
            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error building other files list.", _
                               ex)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Works the same way as PackageLessonOtherFiles, but for the additional-files source,
    ''' destination and the %ADDITIONAL_FILES_LIST% token.
    ''' </summary>
    Private Sub PackageLessonAdditionalFiles(helper As PackageHelper)

        If helper Is Nothing Then Exit Sub

        With helper

            NotifyProgress(helper, _
                           PackageProgressEventTypes.BeginStage, _
                           "Processing additional files")

            ' Reset first, so every early exit below leaves an empty additional-files list in the
            ' manifest.
            .Detokenizer.Tokens.SetString("%ADDITIONAL_FILES_LIST%", "")

            Dim additionalFilesPackager As New AdditionalFilesPackager

            'Confirm path
            If .AdditionalFilesSourcePath = "" Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Information, _
                               "Additional files source path is empty.  No files will be copied.")
                Exit Sub
            End If
            If modGeneric.PathnameValid(.AdditionalFilesSourcePath) = False Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               String.Format("Additional files source path '{0}' invalid.  No files will be copied.", .AdditionalFilesSourcePath))
                Exit Sub
            End If
            If My.Computer.FileSystem.DirectoryExists(.AdditionalFilesSourcePath) = False Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               String.Format("Additional files source path '{0}' not found.  No files will be copied.", .AdditionalFilesSourcePath))
                Exit Sub
            End If
            If modGeneric.PathnameValid(.AdditionalFilesFullPath) = False Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               String.Format("Additional files path '{0}' is invalid.  No files will be copied", .AdditionalFilesFullPath))
                Exit Sub
            End If

            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "Building additional files list")
            Try
                additionalFilesPackager.ParseAdditionalFiles(.AdditionalFilesSourcePath)
            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error parsing additional files.", _
                               ex)
                Exit Sub
            End Try
            If additionalFilesPackager.SourcePathFileCount = 0 Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Information, _
                               "Additional files source path does not contain any files.")
                Exit Sub
            End If

            'Copy additional files to additional files directory
            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           String.Format("{0} additional files found.", _
                                         additionalFilesPackager.SourcePathFileCount))
            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "Copying additional files")
            Try
                ' A copy cancelled from its own operation is reported as Error and does not stop
                ' the job, just as in the other copy steps.
                additionalFilesPackager.CopyAdditionalFiles(.PackageRootPath, _
                                                            .AdditionalFilesRelativePath)
            Catch ex As OperationCanceledException
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Copy additional files operation cancelled by user.")
            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error copying additional files.", _
                               ex)
            End Try

            'Create string list of additional files added
            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "Building additional files list")
            Try
                .Detokenizer.Tokens.SetString("%ADDITIONAL_FILES_LIST%", additionalFilesPackager.GetAdditionalFilesListXMLString(.AdditionalFilesRelativePath))
            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error building additional files list.", _
                               ex)
            End Try
        End With
    End Sub

#End Region

#Region " Common routines for create manifest/metadata "

    ''' <summary>
    ''' Writes the per-lesson manifest from the lesson's template and detokenizer tokens. It exits
    ''' silently when there is no template. Failures are reported as Error, so metadata and ZIP
    ''' creation still follow.
    ''' </summary>
    Private Sub CreateManifest(helper As PackageHelper)
        If helper Is Nothing Then Exit Sub
        If helper.ManifestTemplate = "" Then Exit Sub

        With helper

            NotifyProgress(helper, _
                           PackageProgressEventTypes.BeginStage, _
                           "Generating manifest")
            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "Creating manifest")

            Dim manifestSuccess As Boolean = False

            Try
                Dim manifest As String = _
                 ManifestGenerator.GenerateManifest(.ManifestTemplate, .Detokenizer)
                ' The manifest directory is made before writing because WriteTextFile does not
                ' create folders itself.
                My.Computer.FileSystem.CreateDirectory(.ManifestFullPath)
                WriteTextFile(.ManifestFullName, manifest)
                manifestSuccess = True
            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error creating manifest.", _
                               ex)
            End Try

            If manifestSuccess = True _
             Then NotifyProgress(helper, _
                                 PackageProgressEventTypes.Information, _
                                 "Manifest creation complete.")
        End With
    End Sub

    ''' <summary>
    ''' Writes the per-lesson metadata file from its template and the same detokenizer the manifest
    ''' uses. It exits silently when there is no template, and failures are reported as Error only.
    ''' </summary>
    Private Sub CreateMetadata(helper As PackageHelper)
        If helper Is Nothing Then Exit Sub
        If helper.MetadataTemplate = "" Then Exit Sub

        With helper

            NotifyProgress(helper, _
                           PackageProgressEventTypes.BeginStage, _
                           "Generating metadata")
            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "Creating metadata")

            Dim metadataSuccess As Boolean = False

            Try
                Dim metadata As String = ManifestGenerator.GenerateMetadata(.MetadataTemplate, .Detokenizer)
                My.Computer.FileSystem.CreateDirectory(.MetadataFullPath)
                WriteTextFile(.MetadataFullName, metadata)
                metadataSuccess = True
            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error creating metadata.", _
                               ex)
            End Try

            If metadataSuccess = True _
             Then NotifyProgress(helper, _
                                 PackageProgressEventTypes.Information, _
                                 "Metadata creation complete.")
        End With
    End Sub

    ''' <summary>
    ''' Writes text to a file, replacing any existing contents, and retries when another process
    ''' holds the file. Other errors are rethrown at once. After six failed attempts the last
    ''' sharing or lock error is rethrown to the caller.
    ''' </summary>
    Private Sub WriteTextFile(filename As String, content As String)
        ' Try up to six times
        For retries As Integer = 1 To 6
            Try
                ' Resetting the attributes to Normal clears read-only and similar flags, so
                ' FileMode.Create can overwrite the file. FileShare.None keeps other processes out
                ' while it is being written.
                If System.IO.File.Exists(filename) Then System.IO.File.SetAttributes(filename, IO.FileAttributes.Normal)
                Using f As New System.IO.StreamWriter(New System.IO.FileStream(filename, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None))
                    f.Write(content)
                End Using
            Catch e As System.IO.IOException
                ' From: https://msdn.microsoft.com/en-us/library/bb762930.aspx
                ' FOR REFERENCE: ERROR_SHARING_VIOLATION = 32L '0x00000020
                ' FOR REFERENCE: ERROR_LOCK_VIOLATION    = 33L '0x00000021
                Select Case e.HResult And &HFFFF
                    ' HResult is masked to its low 16 bits so the Win32 error code can be compared
                    ' directly, which leaves 32 or 33 for the two conditions named above.
                    Case 32, 33 ' Sharing violations which happen on write
                        ' File is locked - Retry
                        If retries = 6 Then
                            Throw ' Out of retries, Give up
                        Else
                            ' Try again after a sleep
                            System.Threading.Thread.Sleep(100 * retries)
                            ' Back-off grows linearly: 100, 200, 300, 400 and 500 ms after
                            ' attempts one to five, so at most 1500 ms of waiting before the sixth
                            ' and final attempt.
                            Continue For
                        End If

                    Case Else
                        ' Not a sharing or lock violation - Something else went wrong - Just throw it again
                        Throw
                End Select
            End Try
            ' Leaves the loop after a successful write. Only the retryable IOException path
            ' reaches Continue For.
            Exit For
        Next retries
    End Sub

#End Region

#Region " Common routines for package "

    ''' <summary>
    ''' Deletes the entire package root directory, not just its contents, when
    ''' ClearRootBeforePackaging is set; CreatePackageRootPath recreates it afterwards. The files go
    ''' to the recycle bin unless PermanentlyDeleteFiles is set. OnlyErrorDialogs means Windows may
    ''' show an error dialog during the delete.
    ''' </summary>
    Private Sub ClearPackageRootPath(helper As PackageHelper, options As PackageOptions)

        If helper Is Nothing Then Exit Sub
        If (options And PackageOptions.ClearRootBeforePackaging) = 0 Then Exit Sub

        With helper

            'Check if the directory exists
            'Empty it if it does
            If My.Computer.FileSystem.DirectoryExists(.PackageRootPath) = False Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Information, _
                               String.Format("Package root path '{0}' not found (won't clear).", _
                                             .PackageRootPath))
                Exit Sub
            End If

            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           String.Format("Clearing package root path '{0}'.", _
                                         .PackageRootPath))

            Dim deleteDirectorySuccess As Boolean = False
            Try
                ' A single-line If…Then…Else continued over several lines. Only the chosen
                ' DeleteDirectory call runs.
                If (options And PackageOptions.PermanentlyDeleteFiles) = PackageOptions.PermanentlyDeleteFiles Then _
                    My.Computer.FileSystem.DeleteDirectory(.PackageRootPath, _
                                                           FileIO.UIOption.OnlyErrorDialogs, _
                                                           FileIO.RecycleOption.DeletePermanently) Else _
                    My.Computer.FileSystem.DeleteDirectory(.PackageRootPath, _
                                                           FileIO.UIOption.OnlyErrorDialogs, _
                                                           FileIO.RecycleOption.SendToRecycleBin)
                deleteDirectorySuccess = True

            Catch ex As OperationCanceledException
                ' Raised when the delete is cancelled from its dialog. It is reported as Error
                ' only, so packaging continues into the directory as it is.
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Clear package root path operation cancelled by user.")

            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error clearing package root path.", _
                               ex)

            End Try

            If deleteDirectorySuccess Then
                'Notify that on success.
                If (options And PackageOptions.PermanentlyDeleteFiles) = PackageOptions.PermanentlyDeleteFiles Then
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.Information, _
                                   String.Format("Package root path '{0}' permanently deleted.", _
                                                 .PackageRootPath))
                Else
                    NotifyProgress(helper, _
                                   PackageProgressEventTypes.Information, _
                                   String.Format("Package root path '{0}' deleted (moved to recycle bin).", _
                                                 .PackageRootPath))
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns True if the root already exists or was created, and False if there is no helper or
    ''' creation fails. The course callers treat False as fatal, while PackageCourse skips just that
    ''' lesson.
    ''' </summary>
    Private Function CreatePackageRootPath(helper As PackageHelper) As Boolean

        If helper Is Nothing Then Return False
        With helper

            'Create package root path if it doesn't exist
            If My.Computer.FileSystem.DirectoryExists(.PackageRootPath) = True Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Information, _
                               String.Format("Package root path '{0}' found.", _
                                             .PackageRootPath))
                Return True
            End If

            Dim createPackageRootPathSuccess As Boolean = False

            Try
                My.Computer.FileSystem.CreateDirectory(.PackageRootPath)
                createPackageRootPathSuccess = True

            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               String.Format("Error creating package root path '{0}'.", _
                                             .PackageRootPath), _
                               ex)
            End Try

            If createPackageRootPathSuccess = True Then _
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Information, _
                               String.Format("Package root path '{0}' created.", _
                                             .PackageRootPath))
            Return createPackageRootPathSuccess
        End With

    End Function

    ''' <summary>
    ''' Zips the package root into ZipFullName and returns True only if the ZIP was completed
    ''' without cancellation. It returns False, without throwing, when there is no ZIP name,
    ''' DontZipResult is set, the location or name is unusable, or zipping fails. A cancellation
    ''' during zipping is rethrown as PackageCancelException.
    ''' </summary>
    Private Function CreatePackageZipFile(helper As PackageHelper, options As PackageOptions) As Boolean

        If helper Is Nothing Then Return False

        With helper

            If .ZipFilename = "" Then Return False

            NotifyProgress(helper, _
                           PackageProgressEventTypes.BeginStage, _
                           "Processing ZIP package")

            'Determine if we should be zipping, too
            If (options And PackageOptions.DontZipResult) = PackageOptions.DontZipResult Then
                'Zipping is turned off.  If the developer supplied a zip output filename, notify
                'that the zipping step is being skipped.
                If .ZipFilename <> "" Then NotifyProgress(helper, _
                                                          PackageProgressEventTypes.Information, _
                                                          "Skipping package to ZIP file")
                Return False
            End If

            If .ZipFilename = "" Then Return False

            'Output path must exist
            If .GetZipFilePath = "" Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Could not determine location for .ZIP file.  ZIP operation skipped.")
                Return False
            End If
            ' Validation uses the full path and name, while the error message shows only the short
            ' filename.
            If modGeneric.FilenameValid(.ZipFullName) = False Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               String.Format(".ZIP filename '{0}' invalid.  ZIP operation cancelled.", _
                                             .ZipFilename))
                Return False
            End If

            ' An existing ZIP is not deleted beforehand. The zip routine overwrites it.
            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           String.Format("Creating ZIP file '{0}'", .ZipFullName))
            'NOTE:  Don't delete (to preserve history).  Instead, OVERwrite it (in the Zip routine).
            If My.Computer.FileSystem.FileExists(.ZipFullName) = True Then NotifyProgress(helper, _
                                                                                          PackageProgressEventTypes.Information, _
                                                                                          "ZIP file will be overwritten.")

            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           "ZIP file creation in progress")
            Dim zipPackager As ZipFilePackager = Nothing
            Dim createZipSuccess As Boolean = False
            Try
                ' The progress handler is attached for this call only and detached in the Finally,
                ' whether zipping succeeds, fails or is cancelled.
                zipPackager = New ZipFilePackager
                AddHandler zipPackager.ZipProgress, AddressOf Me.OnPackageZipProgress
                zipPackager.ZipPackage(.PackageRootPath, .ZipFullName)
                ' ZipPackage can return normally after a cancellation raised through its progress
                ' events. Testing _cancelled keeps such a partial ZIP from being reported as a
                ' success.
                If _cancelled = False Then createZipSuccess = True

            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error creating ZIP file.", _
                               ex)
            Finally
                If zipPackager IsNot Nothing Then
                    Try
                        RemoveHandler zipPackager.ZipProgress, AddressOf Me.OnPackageZipProgress
                    Catch ex As Exception
                        'Do nothing
                    End Try
                End If
            End Try

            'Check to see if we have been cancelled by the user, if there was an event handler that
            'set the argument's Cancel property to true in the OnPackageZipProgress sub.
            If _cancelled = True Then Throw New PackageCancelException

            If createZipSuccess = True Then NotifyProgress(helper, _
                                                           PackageProgressEventTypes.Information, _
                                                           "ZIP file created.")
            Return createZipSuccess

        End With

    End Function

    ''' <summary>
    ''' Relays zip progress to PackagerZipProgress subscribers and turns cancellation into the
    ''' _cancelled flag. It never throws itself; CreatePackageZipFile checks the flag after
    ''' ZipPackage returns.
    ''' </summary>
    Private Sub OnPackageZipProgress(sender As Object, e As PackageZipProgressEventArgs)
        ' A Cancelled event type from the zipper sets the flag without being forwarded to
        ' subscribers.
        If e.EventType = PackageZipProgressEventTypes.Cancelled Then
            'sets _cancelled to true, also, for future reference
            _cancelled = True
            Exit Sub
        End If

        'Raise the event, at least to the next level of chaining (if any)
        RaiseEvent PackagerZipProgress(Me, e)

        'See if we've been cancelled by an event handler
        If e.Cancel = True Then
            'Sets _cancelled to true, also, for the future reference
            _cancelled = True
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Deletes the unzipped package root after a successful ZIP. It only acts when
    ''' DeleteZipSourceFiles is set, DontZipResult is not set, and both the directory and the ZIP
    ''' file exist.
    ''' </summary>
    Private Sub DeletePackageFilesAfterZip(helper As PackageHelper, options As PackageOptions)

        If helper Is Nothing Then Exit Sub
        If (options And PackageOptions.DeleteZipSourceFiles) = 0 Then Exit Sub
        If (options And PackageOptions.DontZipResult) = PackageOptions.DontZipResult Then Exit Sub

        With helper

            If .ZipFilename = "" Then Exit Sub
            'Check for file and directory
            If My.Computer.FileSystem.DirectoryExists(.PackageRootPath) = False Then Exit Sub
            If My.Computer.FileSystem.FileExists(.ZipFullName) = False Then Exit Sub

            'We *never* want to be able to delete a top-level directory by mistake.
            If My.Computer.FileSystem.GetDirectoryInfo(.PackageRootPath).Parent Is Nothing Then
                ' A directory with no parent is a volume root such as C:\, and it is refused
                ' outright.
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Warning, PackagerWarningTypes.PackageRootIsRootPath, _
                               "The package root path is a top-level path and cannot be deleted.")
                Exit Sub
            End If

            'Check for a package directory that the developer supplied as the output directory
            'for the zip file.  Never delete that directory!!!
            If .PackageRootPath.ToLower = .GetZipFilePath.ToLower Then
                ' Compared case-insensitively. If the ZIP was written into the package root
                ' itself, deleting that root would also delete the ZIP.
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Warning, PackagerWarningTypes.PackageRootMismatched, _
                               "The ZIP file was created in the same directory as the package.  The package root path cannot be deleted.")
                Exit Sub
            End If

            'We've passed all cases!  Delete!
            NotifyProgress(helper, _
                           PackageProgressEventTypes.Information, _
                           String.Format("Deleting package root path '{0}'", _
                                         .PackageRootPath))

            'It's possible that the directory cannot be deleted.  This can happen when
            'we zip up the root of a volume such as C:  It will have the hidden/system
            'directories such as System Volume Information, which normal users are not
            'able to delete.  Therefore, trap for this condition.  If not able to delete
            'the directory, just leave it.

            'Re-worked to send it to the recycle bin
            Try
                ' Recycle bin or permanent deletion follows the same PermanentlyDeleteFiles option
                ' that ClearPackageRootPath uses.
                If (options And PackageOptions.PermanentlyDeleteFiles) = PackageOptions.PermanentlyDeleteFiles _
                 Then My.Computer.FileSystem.DeleteDirectory(.PackageRootPath, _
                                                             FileIO.UIOption.OnlyErrorDialogs, _
                                                             FileIO.RecycleOption.DeletePermanently) Else _
                    My.Computer.FileSystem.DeleteDirectory(.PackageRootPath, _
                                                           FileIO.UIOption.OnlyErrorDialogs, _
                                                           FileIO.RecycleOption.SendToRecycleBin)
            Catch ex As OperationCanceledException
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Deleting package root path operation cancelled by user.")

            Catch ex As Exception
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Error, _
                               "Error deleting package root path.", _
                               ex)

            End Try

            If (options And PackageOptions.PermanentlyDeleteFiles) = PackageOptions.PermanentlyDeleteFiles Then
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Information, _
                               String.Format("Package root path '{0}' permanently deleted.", _
                                             .PackageRootPath))
            Else
                NotifyProgress(helper, _
                               PackageProgressEventTypes.Information, _
                               String.Format("Package root path '{0}' deleted (moved to recycle bin).", _
                                             .PackageRootPath))
            End If
        End With

    End Sub

#End Region

    ''' <summary>
    ''' Example: if the map order is A (an image lesson type), B (missing from the descriptions), C
    ''' (a lesson), this returns "C". It requires Map and LessonDescriptions to be set and returns
    ''' "" when the walk finds no lesson-type entry.
    ''' </summary>
    Protected Function GetFirstLessonTypeLessonID(course As CourseDescription) As String
        'This routine loops through the map to find the first lesson defined in the map
        'It also checks to see if each is in the LessonDescriptions collection and if
        'its lesson type is a lesson (as opposed to an image, movie, etc.)

        'If the first found lesson is not a lesson, keeps trying.  When out of lessons,
        'exits the loop.
        With course
            'Find the first lessonID
            Dim lessonID As String = .Map.FirstLessonID
            Do While lessonID <> ""
                If .LessonDescriptions.Contains(lessonID) = True Then
                    If .LessonDescriptions(lessonID).LessonType = LessonTypes.Lesson Then
                        Return lessonID
                    End If
                End If
                lessonID = .Map.NextLinearOf(lessonID)
            Loop
        End With

        Return ""

    End Function

    ''' <summary>
    ''' The search starts after currentLessonID, so the current lesson is never returned again. The
    ''' walk ends when NextLinearOf returns "", and the method then returns "".
    ''' </summary>
    Protected Function GetNextLessonTypeLessonID(course As CourseDescription, currentLessonID As String) As String

        'This routine loops through the map to find the next lesson defined in the map
        'It also checks to see if it's in the LessonDescriptions collection and if
        'its lessonType is a lesson (as opposed to an image, movie, etc.)

        'If the found lessonID is not a lesson, keeps trying.  When out of lessons,
        'exits the loop.
        With course
            'Find the next lessonID
            Dim lessonID As String = .Map.NextLinearOf(currentLessonID)
            Do While lessonID <> ""
                If .LessonDescriptions.Contains(lessonID) = True Then
                    If .LessonDescriptions(lessonID).LessonType = LessonTypes.Lesson _
                     Then Return lessonID
                End If
                lessonID = .Map.NextLinearOf(lessonID)
            Loop
        End With
        Return ""
    End Function

    ''' <summary>
    ''' Falls back to the lesson ID itself, so error messages can always name the lesson, even for
    ''' IDs that are not in the descriptions.
    ''' </summary>
    Protected Function GetLessonTitle(course As CourseDescription, lessonID As String) As String
        'This routine returns the LessonTitle for the selected lesson
        'if it can get it and returns the lessonID if not.  It works
        'even if the course descriptions are not available.
        If course Is Nothing _
         OrElse course.LessonDescriptions Is Nothing _
         OrElse course.LessonDescriptions.Contains(lessonID) = False _
         Then Return lessonID
        Return course.LessonDescriptions(lessonID).Title
    End Function

    ''' <summary>
    ''' Each of the three shorter overloads forwards to the five-argument version, filling in
    ''' PackagerWarningTypes.None and/or Nothing for the exception.
    ''' </summary>
    Private Sub NotifyProgress(helper As PackageHelper, _
                               progressEventType As PackageProgressEventTypes, _
                               message As String)
        NotifyProgress(helper,
                       progressEventType,
                       message,
                       PackagerWarningTypes.None,
                       Nothing)
    End Sub
    Private Sub NotifyProgress(helper As PackageHelper, _
                               progressEventType As PackageProgressEventTypes, _
                               warningType As PackagerWarningTypes, _
                               message As String)
        NotifyProgress(helper, _
                       progressEventType, _
                       message, _
                       warningType, _
                       Nothing)
    End Sub
    Private Sub NotifyProgress(helper As PackageHelper, _
                               progressEventType As PackageProgressEventTypes, _
                               message As String, _
                               ex As Exception)
        NotifyProgress(helper, _
                       progressEventType, _
                       message, _
                       PackagerWarningTypes.None, _
                       ex)
    End Sub
    ''' <summary>
    ''' Raises PackagerProgress only when a helper is given, and a handler that sets args.Cancel
    ''' sets _cancelled. Afterwards, any type other than FatalError or End throws
    ''' PackageCancelException while _cancelled is set, even without a helper. Example: a handler
    ''' cancels on an Information message. The exception unwinds to the public method, whose
    ''' FatalError and End messages then pass without throwing again.
    ''' </summary>
    Private Sub NotifyProgress(helper As PackageHelper, _
                               progressEventType As PackageProgressEventTypes, _
                               message As String, _
                               warningType As PackagerWarningTypes, _
                               ex As Exception)
        If helper IsNot Nothing Then
            Dim args As New PackageProgressEventArgs(progressEventType, _
                                                     helper.LessonID, _
                                                     message, _
                                                     warningType, _
                                                     ex)
            RaiseEvent PackagerProgress(Me, args)
            If args.Cancel = True Then _cancelled = True
        End If

        If (progressEventType <> PackageProgressEventTypes.FatalError) _
         AndAlso (progressEventType <> PackageProgressEventTypes.End) _
         AndAlso _cancelled = True _
         Then Throw New PackageCancelException
    End Sub


    ''' <summary>
    ''' Builds the helper for the first lesson-type lesson of the course. Any exception is reported
    ''' as Error through the placeholder helper, and the method returns Nothing. The callers then
    ''' treat Nothing as a fatal course-level failure.
    ''' </summary>
    Private Function GetCourseHelper(emptyHelper As PackageHelper, _
                                     course As CourseDescription, _
                                     contentDB As Impression.DB.ContentDatabase, _
                                     helpers As ArrayList) As PackageHelper
        'This routine creates the helper object for the first lesson of the course.
        'This object holds all of the properties for the "course" object for the
        'package process.

        'Get the first lesson's lessonID
        Try
            Dim lessonID As String = GetFirstLessonTypeLessonID(course)
            If lessonID = "" Then Return Nothing
            ' Uses the four-argument PackageHelper constructor, unlike GetLessonHelper, which uses
            ' the three-argument one.
            Return New PackageHelper(lessonID, course, contentDB, "")

        Catch ex As Exception
            NotifyProgress(emptyHelper, _
                           PackageProgressEventTypes.Error, _
                           "Error creating course helper object from first lesson.", _
                           ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing for an empty ID or when the PackageHelper constructor throws. The error is
    ''' reported through a temporary helper built from the lesson ID, so the event still carries
    ''' that lesson's ID.
    ''' </summary>
    Private Function GetLessonHelper(lessonID As String, course As CourseDescription, contentDB As Impression.DB.ContentDatabase) As PackageHelper
        'This routine creates the helper object for a lesson and also creates
        'the directory structure for where the files will be copied to
        If lessonID = "" Then
            Return Nothing
        Else
            Try
                Return New PackageHelper(lessonID, course, contentDB)
            Catch ex As Exception
                NotifyProgress(New PackageHelper(lessonID), _
                               PackageProgressEventTypes.Error, _
                               String.Format("Error creating helper object for lesson {0}.", _
                                             GetLessonTitle(course, lessonID)), _
                               ex)
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Collects each helper's Detokenizer into a typed array, keeping the order of helpers. It
    ''' returns Nothing if anything fails, for example an element that is not a PackageHelper.
    ''' </summary>
    Private Function GetDetokenizers(helpers As ArrayList) As Detokenizer()
        Try
            Dim detokenizers As New ArrayList
            For Each helper As PackageHelper In helpers
                detokenizers.Add(helper.Detokenizer)
            Next
            Return CType(detokenizers.ToArray(GetType(Detokenizer)), Detokenizer())
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
