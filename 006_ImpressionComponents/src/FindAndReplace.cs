/*
 * Defines the option and result enums for searching lesson text: how a string must match, which
 * kind of container a match was found in, which parts of a storyboard to search, and the lock
 * states a lesson reference can report.
 */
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
    /// Locations are combined with bitwise OR, and TextFinder tests each one with &amp;. For
    /// example, TitleIdentifier | Assets gives 0x6.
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

    public enum LessonReferenceLockStatusTypes
    {
        Error = -2,
        NotQueried = -1,
        None = 0,
        Unknown = 1,
        ContentServer = 2,
        LMS = 3,
        Impression = 4,
        MultipleUnknown = 5,
        MultipleContentServer = 6,
        MultipleLMS = 7,
        MultipleImpression = 8,
    }
}
