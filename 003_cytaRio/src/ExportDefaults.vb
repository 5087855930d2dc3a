' Holds the shared defaults for an export: names for the lesson data folder, lesson XML, media
' folder, manifest and metadata files, plus the lesson optimize and XML output flags. These are
' mutable fields, not constants.
Imports Impression.Persistence
Imports Impression.DB

Public Class ExportDefaults
    Public Shared DefaultLessonDataPath As String = "data"
    Public Shared DefaultLessonXMLFilename As String = "lesson.xml"
    Public Shared DefaultLessonMediaPath As String = "media"
    Public Shared DefaultManifestFilename As String = "imsmanifest.xml"
    Public Shared DefaultMetadataFilename As String = "course_metadata.xml"
    Public Shared DefaultLessonOptimizeFlags As LessonOptimizeFlags = LessonOptimizeFlags.removeEmptyMaps Or LessonOptimizeFlags.removeOrphanedStoryboards
    Public Shared DefaultLessonXMLOutputFlags As XMLOutputFlags = XMLOutputFlags.none
End Class
