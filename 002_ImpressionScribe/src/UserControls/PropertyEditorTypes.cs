/*
 * Names each kind of layout field, from text and number inputs through media, geometry and
 * storyboard references to layout-only entries such as spacers, breaks and section titles.
 */
namespace ImpressionScribe.UserControls
{
    /// <summary>The kinds of layout field NewProject writes into a project's default layouts (GetMarkUpForPropertyType).</summary>
    public enum PropertyEditorTypes
    {
        /// <summary>
        /// No values are given, so SingleLineText is 0 and each later member is one higher.
        /// Inserting or reordering members renumbers all those after it, which matters wherever
        /// these are kept as integers.
        /// </summary>
        SingleLineText,
        MultiLineText,
        MultiLineDescription,
        RichTextEditor,
        Number,
        Checkbox,
        DropDownList,
        MultiSelect,
        Color,
        Font,
        Asset,
        Audio,
        Video,
        Flash,
        Graphic,
        Url,
        Position,
        Offset,
        OffsetPercentage,
        Size,
        Rectangle,
        StoryboardLocation,
        DisplayRange,
        Spacer,
        Break,
        Instructions,
        InstructionsEditor,
        SectionTitle
    }
}
