using System;

namespace Impression.Components
{
    /*********************** Enums ************************/

    [FlagsAttribute]
    public enum XmlOutputFlags
    {
        /// <summary>
        /// Stored in project properties as an int, so the existing bit values must not be
        /// renumbered.
        /// </summary>
        None = 0,
        Prettyprint = 0x40,
        IncludeProcessingInstructions = 0x80,
        DontEncodeProperties = 0x100,
        IncludeLessonTokens = 0x200,
    }

    /// <summary>
    /// The explicit values may be relied on by stored or compared data, so new members should be
    /// added with new numbers rather than by renumbering existing ones.
    /// </summary>
    public enum DataChangeTypes
    {
        Unknown = -1,
        Other = 0,
        LessonReplaced = 1,
        LessonUpdated = 2,
        LessonMapChanged = 3,
        StoryboardChanged = 4,
        StoryboardAdded = 5,
        StoryboardDeleted = 6,
        StoryboardMoved = 7,
        PropertyChanged = 8,
        ChildElementAdded = 9,
        ChildElementDeleted = 10,
        ChildElementMoved = 11,
        ChildElementReplaced = 12,
        RemediationChanged = 13,
        AssetDescriptionChange = 14,
        AssetSourceChange = 15,
        AssetFilenameChange = 16,
        LocationStartPointChange = 17,
        LocationEndPointChange = 18,
        MediaOptionCaptionsChange = 19,
        MediaOptionsAutoplayChange = 20,
        MediaOptionsLoopChange = 21,
        SequencerPositionChange = 22,
        CommandChange = 23,
        CommonPropertiesChange = 24,
        SequencerMediaChange = 25,
        PurgeStoryboards = 26,
        RecoverStoryboards = 27,
        LessonMapAdded = 28,
        LessonMapDeleted = 29,
        StoryboardsPasted = 30,
        CanvasElementChanged = 31,
        CanvasElementAdded = 32,
        CanvasElementDeleted = 33,
        CanvasElementPropertyChanged = 34,
        CanvasElementMoved = 35,
        CanvasActionChanged = 36,
        PackageFolderChanged = 37,
        PackageAssetChanged = 38,
        PackageAssetDescriptionChanged = 39,
        PackageAssetSourceChanged = 40,
        StoryboardDataChanged = 41,
        LessonPropertyChanged = 42,
        CanvasElementsChanged = 43,
        MediaOptionsDimensionsChange = 44,
    }

    /// <summary>
    /// Values are bits so that several optimisations can be requested at once.
    /// </summary>
    [FlagsAttribute]
    public enum LessonOptimizeFlags
    {
        None = 0,
        OptimizeStoryboards = 0x1,
        RemoveBlankProps = 0x2,
        RemoveEmptyMaps = 0x4,
        RemoveLastModified = 0x8,
        RemoveOrphanedStoryboards = 0x10,
        RemoveNonProjectProps = 0x20
    }
}
