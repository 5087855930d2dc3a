using System;
using System.Windows.Forms;
using Impression.Persistence;

namespace Impression.Components
{
    /*********************** Enums ************************/

    public enum TextFinderMatchTypes
    {
        Contains = 0,
        BeginsWith = 1,
        EndsWith = 2
    }

    public enum TextFinderContainerTypes
    {
        Unknown,
        PersistedPropertiesCollection,
        ChildElement,
        ChildElementCollection
    }

    /// <summary>
    /// Values are bits so that search locations can be combined. None searches no text or asset
    /// properties.
    /// </summary>
    [FlagsAttribute]
    public enum TextFinderLocations
    {
        None = 0,
        TextProperties = 1,
        Assets = 2,
        TitleIdentifier = 4,
        SBType = 8,
        ChildElementNames = 0x10,
        Classification = 0x20,        
    }

    /// <summary>
    /// Negative values are query states; values 5 to 8 describe more than one reference to a
    /// lesson.
    /// </summary>
    public enum LessonReferenceLockStatusTypes
    {
        Error = -2,
        NotQueried = -1,
        None = 0,
        OtherUnknown = 1,
        ReadLock = 2,
        WriteLock = 3,
        Closed = 4,
        MultipleWithOtherUnknown = 5,
        MultipleWithRead = 6,
        MultipleWithWrite = 7,
        MultipleWithClosed = 8,
    }
}
