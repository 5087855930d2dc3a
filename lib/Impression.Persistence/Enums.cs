namespace Impression.Persistence
{
    /// <summary>How a property value is kept when it is written out. Only values that XML can't
    /// carry are really encoded (as base64); the setting itself travels with the value.</summary>
    public enum EncodingTypes
    {
        None = 0,
        Plain = 1,
        Raw = 2,
        RawDataType = 3,
        Base64 = 4,
        Base64Text = 5,
        Expanded = 6,
        Url = 7
    }

    /// <summary>Kinds of items in a course map. The packager and Scribe name the ordinary lesson
    /// differently (Lesson, Normal, Standard, Impression3_Lesson): they are one value.</summary>
    public enum LessonTypes
    {
        Null = 0,
        Lesson = 1,
        Normal = Lesson,
        Standard = Lesson,
        Impression3_Lesson = Lesson,
        Group = 2,
        Root = 3,
        Standalone = 4,
        Ancillary = 5,
        Blank = 6
    }

    /// <summary>Storyboard categories: the layout categories (lower case, as the layouts write
    /// them) and the classification of converted storyboards.</summary>
    public enum StoryboardCategories
    {
        Undefined = 0,
        layout = 1,
        menu = 2,
        container = 3,
        Container = container,
        other = 4,
        question = 5,
        questions = 6,
        presentation = 7,
        interaction = 8,
        simulation = 9,
        Simulation = simulation,
        prompt = 10,
        dialog = 11,
        Unknown = 20,
        Activity = 21,
        Analytical = 22,
        Assessment = 23,
        Interactive = 24,
        Navigational = 25,
        Passive = 26,
        Title = 27,
        Section = 28,
        List = 29,
        TableOfContents = 30,
        Overview = 31,
        Orient = 32,
        Questions = 33,
        KeyPoints = 34,
        Closing = 35,
        Summary = 36,
        SubSummary = 37,
        Custom = 38
    }

}

// The report generator aliases Impression.Persistence.Grid, .List and .Size and uses none of them, while
// Scribe takes Grid and Size from WPF beside "using Impression.Persistence;". As namespaces the names
// serve the aliases without coming into scope with Impression.Persistence.
namespace Impression.Persistence.Grid { internal static class NamespaceMarker { } }
namespace Impression.Persistence.List { internal static class NamespaceMarker { } }
namespace Impression.Persistence.Size { internal static class NamespaceMarker { } }
