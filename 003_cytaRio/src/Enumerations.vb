<Flags()> _
Public Enum LessonOptimizeFlags
    none = 0
    removeBlankProps = 1
    removeEmptyMaps = 2
    removeLastModified = 4
    removeOrphanedStoryboards = 8
    ' The packaging program's names for the two optimizations that run by default.
    TrimMetaData = removeEmptyMaps
    StripRepeatedPictureMetadata = removeOrphanedStoryboards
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
    Fatal = FatalError
End Enum

Public Enum PackageZipProgressEventTypes
    [Cancelled] = -1
    Unknown = 0
    Begin
    Progress
    [End]
    [Error]
End Enum

''' <summary>
''' The packaging program's names for the zip events it shows, compared with
''' PackageZipProgressEventTypes.
''' </summary>
Public Enum EventTypes
    ZipCancel = PackageZipProgressEventTypes.Cancelled
    ZipBegin = PackageZipProgressEventTypes.Begin
    ZipEnd = PackageZipProgressEventTypes.End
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
    None = [Default]
    ' A ZIP is made whenever the course names a ZIP file, so CreateZipFile asks for the default. The
    ' package root is used as given, with no folder of its own; without a ZIP (the authoring
    ' program's no-zip choice) the files stay in that root, so OmitCreatingFolder turns zipping off.
    CreateZipFile = [Default]
    OmitCreatingFolder = DontZipResult
    DeleteExportFilesAfterZip = DeleteZipSourceFiles
End Enum

Public Enum PackagerWarningTypes
    None = 0
    PathEmpty
    MediaFilesMissing
    CannotDeleteZipSourceFiles
    PackageRootIsRootPath
    PackageRootMismatched
    LessonNotMapped
    MissingMediaWarning = MediaFilesMissing
    NonfatalPackagingWarning
    CleanerWarning
    AssetManagerWarning
End Enum

<Flags()> _
Public Enum XMLOutputFlags As Integer
    None = 0
    prettyPrint = &H40
    includeProcessingInstructions = &H80
    dontEncodeProperties = &H100
    includeLessonTokens = &H200
    ' A lesson exported to a file is laid out and starts with the XML declaration.
    Export = prettyPrint Or includeProcessingInstructions
    ' No declaration at all, so none carries a standalone attribute.
    NoXMLStandalone = None
End Enum

Public Enum ImageTypes
    Unknown = 0
End Enum
