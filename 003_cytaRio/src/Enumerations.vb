<Flags()> _
Public Enum LessonOptimizeFlags
    none = 0
    removeBlankProps = 1
    removeEmptyMaps = 2
    removeLastModified = 4
    removeOrphanedStoryboards = 8
End Enum

''' <summary>
''' PackagerLog indexes its prefix and suffix arrays by these values, so a new member gets no prefix
''' or suffix until one is set in its constructor.
''' </summary>
Public Enum PackageProgressEventTypes
    Unknown = 0
    Begin
    BeginStage
    [End]
    Information
    Warning
    [Error]
    FatalError
End Enum

Public Enum PackageZipProgressEventTypes
    [Cancelled] = -1
    Unknown = 0
    Begin
    Progress
    [End]
    [Error]
End Enum

<Flags()> _
Public Enum PackageOptions
    [Default] = 0
    ClearRootBeforePackaging = 1
    DontPackageMedia = 2
    DontZipResult = 4
    DeleteZipSourceFiles = 8
    DontUpdateDatabase = 16
    PermanentlyDeleteFiles = 32   '0x00000020
End Enum

Public Enum PackagerWarningTypes
    None = 0
    PathEmpty
    MediaFilesMissing
    CannotDeleteZipSourceFiles
    PackageRootIsRootPath
    PackageRootMismatched
    LessonNotMapped
End Enum

<Flags()> _
Public Enum XMLOutputFlags As Integer
    none = 0
    prettyPrint = &H40
    includeProcessingInstructions = &H80
    dontEncodeProperties = &H100
    includeLessonTokens = &H200
End Enum
