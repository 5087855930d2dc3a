/*
 * Converts WPF flow-document inline content into Word (Open XML) runs and paragraph settings, and
 * resolves the text or asset file name bound to a report paragraph or graphic from lesson and
 * storyboard properties. AppendInline walks a WPF inline tree recursively, carrying bold, italic,
 * underline and colour down from enclosing spans, and adds Word runs for text runs and line
 * breaks; TrimParagraphBoundaryWhitespace can then strip breaks and newlines at either edge of the
 * built paragraph. GetTextPropertyValue first reads the raw value through GetRawTextPropertyValue
 * and then passes it through ApplyTextReplacements, so find/replace rules see the fully resolved
 * text. Both value lookups fall back to ConnectionInformation.Storyboard when no storyboard is
 * passed, and return an empty string when none is available or an exception is thrown.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.CustomProperties;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Impression.Persistence;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media;
using Drawing = DocumentFormat.OpenXml.Drawing;
using W = DocumentFormat.OpenXml.Wordprocessing;
namespace ReportGenerator
{
    public partial class ReportDocument
    {
        /// <summary>
        /// Sets a paragraph's Word justification from a WPF alignment and creates the paragraph
        /// properties element if it is missing; a null paragraph is ignored. Justify maps to Word's
        /// Both value, while Left and any unlisted alignment map to Left.
        /// </summary>
        private static void ApplyParagraphAlignment(
            W.Paragraph paragraph,
            System.Windows.TextAlignment textAlignment)
        {
            if (paragraph == null)
                return;

            W.ParagraphProperties paragraphProperties = paragraph.GetFirstChild<W.ParagraphProperties>();

            if (paragraphProperties == null)
            {
                paragraphProperties = new W.ParagraphProperties();
                // The Word schema puts paragraph properties before the paragraph's runs, so a
                // newly created properties element is prepended rather than appended.
                paragraph.PrependChild(paragraphProperties);
            }

            JustificationValues justificationValue;

            switch (textAlignment)
            {
                case System.Windows.TextAlignment.Center:
                    justificationValue = JustificationValues.Center;
                    break;

                case System.Windows.TextAlignment.Right:
                    justificationValue = JustificationValues.Right;
                    break;

                case System.Windows.TextAlignment.Justify:
                    justificationValue = JustificationValues.Both;
                    break;

                case System.Windows.TextAlignment.Left:
                default:
                    justificationValue = JustificationValues.Left;
                    break;
            }

            // Existing Justification children are cleared first, so after the assignment below the
            // properties hold exactly one justification.
            paragraphProperties.RemoveAllChildren<Justification>();

            paragraphProperties.Justification = new Justification()
            {
                Val = justificationValue
            };
        }

        /// <summary>
        /// Returns the inline's solid brush colour as a six-digit RGB hex string, with alpha
        /// dropped; for example, opaque red (255, 0, 0) gives "FF0000". A null inline, a non-solid
        /// brush or a fully transparent colour (A == 0) returns the inherited value instead, so a
        /// colour picked up from an enclosing span still reaches children that resolve to none.
        /// </summary>
        private static string GetInlineForeground(TextElement inline, string inherited)
        {
            SolidColorBrush brush = inline?.Foreground as SolidColorBrush;

            if (brush == null || brush.Color.A == 0)
                return inherited;

            return $"{brush.Color.R:X2}{brush.Color.G:X2}{brush.Color.B:X2}";
        }

        /// <summary>
        /// Appends the Word form of one WPF inline to the paragraph. A text Run becomes one Word
        /// run, a LineBreak becomes a run holding a break, and Bold, Italic, Underline and other
        /// Span elements recurse into their children with the matching flag set; any other inline
        /// type adds nothing. Flags only accumulate on the way down, so a child can add formatting
        /// but cannot turn off bold, italic or underline set by an enclosing span.
        /// </summary>
        private static void AppendInline(
            W.Paragraph paragraph,
            Inline inline,
            bool bold,
            bool italic,
            bool underline,
            string foreground = null)
        {
            // The resolved colour overwrites the parameter so this run and every recursive child
            // call receive the same value.
            foreground = GetInlineForeground(inline, foreground);

            if (inline is System.Windows.Documents.Run run)
            {
                W.RunProperties properties = new W.RunProperties();

                // Bold comes from an enclosing Bold span or from a FontWeight equal to exactly
                // Bold; other weights such as SemiBold or Black do not set it.
                if (bold || run.FontWeight == FontWeights.Bold)
                {
                    properties.Bold = new W.Bold();
                }

                if (italic || run.FontStyle == System.Windows.FontStyles.Italic)
                {
                    properties.Italic = new W.Italic();
                }

                // Underline is set only by an enclosing Underline span; the run's own text
                // decorations are not read.
                if (underline)
                {
                    properties.Underline = new W.Underline()
                    {
                        Val = UnderlineValues.Single
                    };
                }

                if (!string.IsNullOrEmpty(foreground))
                {
                    properties.Color = new W.Color()
                    {
                        Val = foreground
                    };
                }

                // Runs with no font family source fall back to Arial, and the same font is written
                // for the ASCII, high-ANSI and complex-script ranges.
                string fontFamily = run.FontFamily?.Source;

                if (string.IsNullOrWhiteSpace(fontFamily))
                {
                    fontFamily = "Arial";
                }

                properties.RunFonts = new W.RunFonts()
                {
                    Ascii = fontFamily,
                    HighAnsi = fontFamily,
                    ComplexScript = fontFamily
                };

                // WPF FontSize is in device-independent pixels (1/96 inch), so it is scaled by
                // 72/96 to points, and Word's size value is in half-points, hence the doubling;
                // for example, 16 px gives 12 pt and the value "24". A NaN or non-positive size
                // leaves the size unset.
                double inlineFontSize = run.FontSize;

                if (!double.IsNaN(inlineFontSize) && inlineFontSize > 0)
                {
                    double pointSize =
                        inlineFontSize * 72d / 96d;

                    properties.FontSize = new W.FontSize()
                    {
                        Val = ((int)Math.Round(pointSize * 2d)).ToString()
                    };
                }

                W.Run openXmlRun = new W.Run();

                if (properties.HasChildren)
                {
                    openXmlRun.AppendChild(properties);
                }

                // Preserve keeps leading and trailing spaces in the text, which Word would
                // otherwise collapse; null text is written as an empty string.
                openXmlRun.AppendChild(new W.Text(run.Text ?? string.Empty)
                {
                    Space = SpaceProcessingModeValues.Preserve
                });

                paragraph.AppendChild(openXmlRun);

                return;
            }

            if (inline is LineBreak)
            {
                // A line break becomes its own run that holds only a break and carries no run
                // properties.
                paragraph.AppendChild(new W.Run(new W.Break()));

                return;
            }

            // Each child of a Bold span is appended with bold forced on while the other flags and
            // the colour pass through unchanged.
            if (inline is System.Windows.Documents.Bold boldSpan)
            {
                foreach (Inline child in boldSpan.Inlines)
                {
                    AppendInline(
                        paragraph,
                        child,
                        true,
                        italic,
                        underline,
                        foreground);
                }

                return;
            }

            // Each child of an Italic span is appended with italic forced on.
            if (inline is System.Windows.Documents.Italic italicSpan)
            {
                foreach (Inline child in italicSpan.Inlines)
                {
                    AppendInline(
                        paragraph,
                        child,
                        bold,
                        true,
                        underline,
                        foreground);
                }

                return;
            }

            // Each child of an Underline span is appended with underline forced on.
            if (inline is System.Windows.Documents.Underline underlineSpan)
            {
                foreach (Inline child in underlineSpan.Inlines)
                {
                    AppendInline(
                        paragraph,
                        child,
                        bold,
                        italic,
                        true,
                        foreground);
                }

                return;
            }

            // In WPF, Bold, Italic, Underline and Hyperlink all derive from Span, so this general
            // case must come after the specific ones or their flags would be lost; Hyperlink
            // children end up here and are written as plain text with the inherited flags.
            if (inline is Span span)
            {
                foreach (Inline child in span.Inlines)
                {
                    AppendInline(
                        paragraph,
                        child,
                        bold,
                        italic,
                        underline,
                        foreground);
                }
            }
        }

        /// <summary>
        /// Removes line breaks and CR/LF characters from the start and/or end of a paragraph built
        /// by AppendInline. The start pass walks runs from the first and the end pass from the
        /// last, and each stops at the first run whose boundary text still has content after
        /// trimming. Runs left empty are deleted; a null paragraph is ignored.
        /// </summary>
        private static void TrimParagraphBoundaryWhitespace(
            W.Paragraph paragraph,
            bool trimStart,
            bool trimEnd)
        {
            if (paragraph == null)
                return;

            if (trimStart)
            {
                // ToList takes a snapshot so runs can be removed inside the loop without
                // disturbing the enumeration.
                foreach (W.Run run in paragraph.Elements<W.Run>().ToList())
                {
                    // Breaks are removed only while the run has no non-empty text, so a run that
                    // holds real text keeps all its breaks. A break-only run made from a LineBreak
                    // loses its break here and is then deleted below because it has no children
                    // left.
                    W.Break leadingBreak =
                        run.Elements<W.Break>().FirstOrDefault();

                    while (leadingBreak != null &&
                           !run.Elements<W.Text>().Any(t => !string.IsNullOrEmpty(t.Text)))
                    {
                        leadingBreak.Remove();
                        leadingBreak =
                            run.Elements<W.Break>().FirstOrDefault();
                    }

                    // Only the first text element of each run is trimmed; runs built by
                    // AppendInline hold a single text element.
                    W.Text firstText = run.Elements<W.Text>().FirstOrDefault();

                    // A run with no text moves on to the next run, and it is deleted first if
                    // nothing at all is left in it.
                    if (firstText == null)
                    {
                        if (!run.HasChildren)
                            run.Remove();

                        continue;
                    }

                    string original = firstText.Text ?? string.Empty;
                    // Only carriage returns and line feeds are trimmed; spaces and tabs stay. For
                    // example, "\r\nHello" becomes "Hello" and the pass stops.
                    string trimmed = original.TrimStart('\r', '\n');
                    firstText.Text = trimmed;

                    // The pass ends once visible text remains, and it also ends on an already
                    // empty text element, leaving later runs untouched.
                    if (trimmed.Length > 0 || original.Length == 0)
                        break;

                    if (original.Length == trimmed.Length)
                        break;

                    // The text was made up only of newlines and is now empty; the run is deleted
                    // if it holds no other non-empty text and no breaks, and the pass continues
                    // with the next run.
                    if (!run.Elements<W.Text>().Any(t => !string.IsNullOrEmpty(t.Text)) &&
                        !run.Elements<W.Break>().Any())
                    {
                        run.Remove();
                    }
                }
            }

            if (trimEnd)
            {
                // The end pass mirrors the start pass, walking runs from last to first and
                // removing trailing breaks and trailing newlines from each run's last text
                // element.
                foreach (W.Run run in paragraph.Elements<W.Run>().Reverse().ToList())
                {
                    W.Break trailingBreak =
                        run.Elements<W.Break>().LastOrDefault();

                    while (trailingBreak != null &&
                           !run.Elements<W.Text>().Any(t => !string.IsNullOrEmpty(t.Text)))
                    {
                        trailingBreak.Remove();
                        trailingBreak =
                            run.Elements<W.Break>().LastOrDefault();
                    }

                    W.Text lastText = run.Elements<W.Text>().LastOrDefault();

                    if (lastText == null)
                    {
                        if (!run.HasChildren)
                            run.Remove();

                        continue;
                    }

                    string original = lastText.Text ?? string.Empty;
                    // For example, "Done\r\n" becomes "Done", and the pass stops at this run.
                    string trimmed = original.TrimEnd('\r', '\n');
                    lastText.Text = trimmed;

                    if (trimmed.Length > 0 || original.Length == 0)
                        break;

                    if (original.Length == trimmed.Length)
                        break;

                    // The run's last text held only newlines; the run is dropped if nothing
                    // visible or no break is left, and the pass moves to the preceding run.
                    if (!run.Elements<W.Text>().Any(t => !string.IsNullOrEmpty(t.Text)) &&
                        !run.Elements<W.Break>().Any())
                    {
                        run.Remove();
                    }
                }
            }
        }

        /// <summary>
        /// Resolves the raw bound value first and then applies the paragraph's find/replace rules
        /// to it, so the rules act on the final text rather than on the property query.
        /// </summary>
        private static string GetTextPropertyValue(
            ParagraphData paragraphData,
            Storyboard storyboard = null)
        {
            string value = GetRawTextPropertyValue(paragraphData, storyboard);
            return ApplyTextReplacements(value, paragraphData);
        }

        /// <summary>
        /// Applies the paragraph's replacement rules in list order, each working on the output of
        /// the one before, so an earlier rule can create or remove matches for a later one. A null
        /// or empty value, disabled find/replace or a null rule list returns the value unchanged.
        /// For example, a plain rule with Find "Lesson" and Replace "Module" turns "Lesson 1" into
        /// "Module 1".
        /// </summary>
        private static string ApplyTextReplacements(
            string value, ParagraphData paragraphData)
        {
            if (string.IsNullOrEmpty(value))
                return value;

            if (paragraphData == null ||
                !paragraphData.UseFindReplace ||
                paragraphData.TextReplacements == null)
            {
                return value;
            }

            foreach (TextReplacement replacement in
                     paragraphData.TextReplacements)
            {
                // Null entries and rules with an empty Find are skipped, because an empty pattern
                // cannot be replaced.
                if (replacement == null ||
                    string.IsNullOrEmpty(replacement.Find))
                {
                    continue;
                }

                // A null Replace is treated as empty, so that rule deletes every match.
                string replace = replacement.Replace ?? string.Empty;

                try
                {
                    if (replacement.UseRegex)
                    {
                        // Regex rules allow substitutions such as $1 in the replacement, and the
                        // one-second timeout makes a slow pattern throw instead of running on.
                        value = System.Text.RegularExpressions.Regex.Replace(
                            value,
                            replacement.Find,
                            replace,
                            System.Text.RegularExpressions.RegexOptions.None,
                            TimeSpan.FromSeconds(1));
                    }
                    else
                    {
                        // Plain rules use string.Replace, which matches ordinally and is
                        // case-sensitive.
                        value = value.Replace(replacement.Find, replace);
                    }
                }
                catch
                {
                    // Ignore invalid regex or unresolved replacements
                }
            }

            return value;
        }

        /// <summary>
        /// Picks the data source from PropertyType: Lesson reads ConnectionInformation.Lesson,
        /// Common and Storyboard read the current storyboard's properties, and the query-based
        /// types are passed to GetTextFromQuery. Within each source, DataType selects which typed
        /// getter is used and how its result is turned into text. Missing properties use the
        /// defaults passed to each getter, and any exception is logged and yields an empty string.
        /// </summary>
        private static string GetRawTextPropertyValue(
            ParagraphData paragraphData,
            Storyboard storyboard = null)
        {
            try
            {
                Storyboard currentStoryboard =
                    storyboard ?? ConnectionInformation.Storyboard;

                // With no storyboard available the result is empty, even for lesson properties
                // that do not read the storyboard.
                if (currentStoryboard == null)
                {
                    return "";
                }

                DataTypes dataType = paragraphData.DataType;
                PropertyTypes propertyType = paragraphData.PropertyType;
                PropertyQuery propertyQuery = paragraphData.PropertyQuery;

                switch (propertyType)
                {
                    // Lesson values come from ConnectionInformation.Lesson whatever storyboard was
                    // passed; a null lesson throws and ends in the catch block below, returning an
                    // empty string.
                    case PropertyTypes.Lesson:
                        Lesson lesson =
                            ConnectionInformation.Lesson;

                        switch (dataType)
                        {
                            case DataTypes.Text:
                                // With RemoveRichText set, the stored string goes through
                                // HtmlUtilities.ConvertToPlainText; otherwise it is returned as
                                // stored.
                                return paragraphData.RemoveRichText
                                    ? HtmlUtilities.ConvertToPlainText(
                                        lesson.Properties.GetString(
                                            paragraphData.PropertyQuery.PropertyName,
                                            string.Empty))
                                    : lesson.Properties.GetString(
                                        paragraphData.PropertyQuery.PropertyName,
                                        string.Empty);

                            case DataTypes.Asset:
                                AssetData lessonAsset =
                                    lesson.Properties.GetAsset(
                                        paragraphData.PropertyQuery.PropertyName,
                                        new AssetData("", "", "", null));

                                // Description and Source pick those fields; Path and any other
                                // asset property type return the file name.
                                switch (paragraphData.AssetPropertyType)
                                {
                                    case AssetPropertyTypes.Description:
                                        return lessonAsset.Description;

                                    case AssetPropertyTypes.Source:
                                        return lessonAsset.Source;

                                    case AssetPropertyTypes.Path:
                                    default:
                                        return lessonAsset.Filename;
                                }

                            case DataTypes.Location:
                                LocationData lessonLocation =
                                    lesson.Properties.GetLocation(
                                        paragraphData.PropertyQuery.PropertyName,
                                        new LocationData("", "", ""));

                                string lessonPoint = string.Empty;

                                // End selects the end point, and Start or any other value selects
                                // the start point; GetLocationText then formats the point
                                // according to the display type.
                                switch (paragraphData.LocationPropertyType)
                                {
                                    case LocationPropertyTypes.Start:
                                        lessonPoint = lessonLocation.StartPoint;
                                        break;

                                    case LocationPropertyTypes.End:
                                        lessonPoint = lessonLocation.EndPoint;
                                        break;
                                    default:
                                        lessonPoint = lessonLocation.StartPoint;
                                        break;
                                }

                                return GetLocationText(
                                    lessonPoint,
                                    paragraphData.LocationDisplayType);

                            case DataTypes.Number:
                                // A missing number falls back to -1, so it renders as "-1".
                                return lesson.Properties.GetNumber(
                                    paragraphData.PropertyQuery.PropertyName,
                                    -1).ToString();

                            case DataTypes.Boolean:
                                // Booleans render through bool.ToString, giving "True" or "False";
                                // a missing value gives "False".
                                return lesson.Properties.GetBoolean(
                                    paragraphData.PropertyQuery.PropertyName,
                                    false).ToString();

                            case DataTypes.Package:
                                PackageData lessonPackage =
                                    lesson.Properties.GetPackage(
                                        paragraphData.PropertyQuery.PropertyName,
                                        new PackageData(
                                            "",
                                            null));

                                switch (paragraphData.PackagePropertyType)
                                {
                                    case PackagePropertyTypes.Folder:
                                        return lessonPackage.FolderName;

                                    case PackagePropertyTypes.AssetDescription:
                                        return lessonPackage.Asset.Description;

                                    case PackagePropertyTypes.AssetSource:
                                        return lessonPackage.Asset.Source;

                                    default:
                                        // The default case joins the folder and the asset file
                                        // name with a slash; for example, folder "Intro" and file
                                        // "clip.mp4" give "Intro/clip.mp4".
                                        return lessonPackage.FolderName + "/" + lessonPackage.Asset.Filename;
                                }
                        }

                        // Data types with no case here leave the switch and fall through to the
                        // empty-string return at the end.
                        break;

                    case PropertyTypes.Common:
                        switch (dataType)
                        {
                            case DataTypes.Text:
                                // For Common text, the property names "classification" and
                                // "category", matched in any letter case through ToLower, read
                                // storyboard fields instead of the property bag.
                                if (paragraphData.PropertyQuery?.PropertyName?.ToLower() == "classification")
                                {
                                    return currentStoryboard.Classification;
                                }
                                else if (paragraphData.PropertyQuery?.PropertyName?.ToLower() == "category")
                                {
                                    string category = currentStoryboard.Category.ToString();

                                    // The category text gets an upper-case first letter; for
                                    // example, "interactive" becomes "Interactive". An empty
                                    // category string throws here and ends in the catch block with
                                    // an empty result.
                                    return category[0].ToString().ToUpper() + category.Substring(1);
                                }
                                else
                                {
                                    return paragraphData.RemoveRichText
                                        ? HtmlUtilities.ConvertToPlainText(
                                            currentStoryboard.Properties.GetString(
                                                paragraphData.PropertyQuery.PropertyName,
                                                string.Empty))
                                        : currentStoryboard.Properties.GetString(
                                            paragraphData.PropertyQuery.PropertyName,
                                            string.Empty);
                                }

                            case DataTypes.Asset:
                                AssetData commonAsset =
                                    currentStoryboard.Properties.GetAsset(
                                        paragraphData.PropertyQuery.PropertyName,
                                        new AssetData("", "", "", null));

                                // Unlike the lesson branch, this switch has no default, so an
                                // unlisted asset property type breaks out and returns an empty
                                // string.
                                switch (paragraphData.AssetPropertyType)
                                {
                                    case AssetPropertyTypes.Path:
                                        return commonAsset.Filename;

                                    case AssetPropertyTypes.Description:
                                        return commonAsset.Description;

                                    case AssetPropertyTypes.Source:
                                        return commonAsset.Source;
                                }

                                break;

                            case DataTypes.Location:
                                LocationData commonLocation =
                                    currentStoryboard.Properties.GetLocation(
                                        paragraphData.PropertyQuery.PropertyName,
                                        new LocationData("", "", ""));

                                string commonPoint = string.Empty;

                                switch (paragraphData.LocationPropertyType)
                                {
                                    case LocationPropertyTypes.Start:
                                        commonPoint = commonLocation.StartPoint;
                                        break;

                                    case LocationPropertyTypes.End:
                                        commonPoint = commonLocation.EndPoint;
                                        break;
                                    default:
                                        commonPoint = commonLocation.StartPoint;
                                        break;
                                }

                                return GetLocationText(
                                    commonPoint,
                                    paragraphData.LocationDisplayType);

                            case DataTypes.Number:
                                return currentStoryboard.Properties.GetNumber(
                                    paragraphData.PropertyQuery.PropertyName,
                                    -1).ToString();

                            case DataTypes.Boolean:
                                return currentStoryboard.Properties.GetBoolean(
                                    paragraphData.PropertyQuery.PropertyName,
                                    false).ToString();

                            case DataTypes.Package:
                                PackageData commonPackage =
                                    currentStoryboard.Properties.GetPackage(
                                        paragraphData.PropertyQuery.PropertyName,
                                        new PackageData(
                                            "",
                                            null));

                                switch (paragraphData.PackagePropertyType)
                                {
                                    case PackagePropertyTypes.Folder:
                                        return commonPackage.FolderName;

                                    case PackagePropertyTypes.AssetDescription:
                                        return commonPackage.Asset.Description;

                                    case PackagePropertyTypes.AssetSource:
                                        return commonPackage.Asset.Source;

                                    default:
                                        return commonPackage.FolderName + "/" + commonPackage.Asset.Filename;
                                }
                        }

                        break;

                    case PropertyTypes.Storyboard:
                        switch (dataType)
                        {
                            case DataTypes.Text:
                                // Title and Identifier read storyboard fields directly;
                                // PropertyName and any other type read the named string property.
                                switch (paragraphData.StoryboardPropertyType)
                                {
                                    case StoryboardPropertyTypes.Title:
                                        return currentStoryboard.Title;

                                    case StoryboardPropertyTypes.Identifier:
                                        return currentStoryboard.Identifier;

                                    case StoryboardPropertyTypes.PropertyName:
                                    default:
                                        // Only the non-plain-text branch trims surrounding
                                        // whitespace; converted plain text is returned without a
                                        // Trim.
                                        return paragraphData.RemoveRichText
                                            ? HtmlUtilities.ConvertToPlainText(
                                                currentStoryboard.Properties.GetString(
                                                    paragraphData.PropertyQuery.PropertyName,
                                                    string.Empty))
                                            : currentStoryboard.Properties.GetString(
                                                paragraphData.PropertyQuery.PropertyName,
                                                string.Empty).Trim();
                                }

                            case DataTypes.Asset:
                                AssetData storyboardAsset =
                                    currentStoryboard.Properties.GetAsset(
                                        paragraphData.PropertyQuery.PropertyName,
                                        new AssetData("", "", "", null));

                                // As in the Common branch, an unlisted asset property type breaks
                                // out and yields an empty string.
                                switch (paragraphData.AssetPropertyType)
                                {
                                    case AssetPropertyTypes.Path:
                                        return storyboardAsset.Filename;

                                    case AssetPropertyTypes.Description:
                                        return storyboardAsset.Description;

                                    case AssetPropertyTypes.Source:
                                        return storyboardAsset.Source;
                                }

                                break;

                            case DataTypes.Location:
                                LocationData storyboardLocation =
                                    currentStoryboard.Properties.GetLocation(
                                        paragraphData.PropertyQuery.PropertyName,
                                        new LocationData("", "", ""));

                                string storyboardPoint = string.Empty;

                                switch (paragraphData.LocationPropertyType)
                                {
                                    case LocationPropertyTypes.Start:
                                        storyboardPoint = storyboardLocation.StartPoint;
                                        break;

                                    case LocationPropertyTypes.End:
                                        storyboardPoint = storyboardLocation.EndPoint;
                                        break;
                                    default:
                                        storyboardPoint = storyboardLocation.StartPoint;
                                        break;
                                }

                                return GetLocationText(
                                    storyboardPoint,
                                    paragraphData.LocationDisplayType);

                            case DataTypes.Number:
                                return currentStoryboard.Properties.GetNumber(
                                    paragraphData.PropertyQuery.PropertyName,
                                    -1).ToString();

                            case DataTypes.Boolean:
                                return currentStoryboard.Properties.GetBoolean(
                                    paragraphData.PropertyQuery.PropertyName,
                                    false).ToString();

                            case DataTypes.Package:
                                PackageData storyboardPackage =
                                    currentStoryboard.Properties.GetPackage(
                                        paragraphData.PropertyQuery.PropertyName,
                                        new PackageData(
                                            "",
                                            null));

                                switch (paragraphData.PackagePropertyType)
                                {
                                    case PackagePropertyTypes.Folder:
                                        return storyboardPackage.FolderName;

                                    case PackagePropertyTypes.AssetDescription:
                                        return storyboardPackage.Asset.Description;

                                    case PackagePropertyTypes.AssetSource:
                                        return storyboardPackage.Asset.Source;

                                    default:
                                        return storyboardPackage.FolderName + "/" + storyboardPackage.Asset.Filename;
                                }
                        }

                        break;

                    // These five property types are resolved by GetTextFromQuery, which receives
                    // the caller's storyboard argument, possibly null, and not the fallback
                    // storyboard chosen above.
                    case PropertyTypes.CommonChildren:
                    case PropertyTypes.Specific:
                    case PropertyTypes.CanvasText:
                    case PropertyTypes.CanvasGraphic:
                    case PropertyTypes.CanvasAction:
                        string result = GetTextFromQuery(paragraphData, storyboard);
                        return result;
                }
                // Reached for property types with no case and for branches that break out without
                // returning.
                return "";
            }
            catch (Exception ex)
            {
                // Exceptions are written to the console and swallowed, so callers see an empty
                // string, the same as for a missing value.
                Console.WriteLine(ex.Message);
                return "";
            }
        }
        /// <summary>
        /// Resolves the asset file name bound to a graphic and never its description or source.
        /// Lesson assets come from ConnectionInformation.Lesson, Storyboard and Common assets from
        /// the current storyboard's properties, and the four query-based types go through
        /// GetAssetFromQuery; CanvasText and any other type give an empty string. Errors are logged
        /// to the console and also give an empty string.
        /// </summary>
        private static string GetAssetPropertyValue(GraphicData graphichData, Storyboard storyboard = null)
        {
            try
            {
                // The same fallback as for text applies: with no storyboard passed or set on
                // ConnectionInformation, nothing is resolved, even for lesson assets.
                Storyboard currentStoryboard = storyboard ?? ConnectionInformation.Storyboard;

                if (currentStoryboard == null)
                {
                    return "";
                }

                PropertyTypes propertyType = graphichData.PropertyType;
                PropertyQuery propertyQuery = graphichData.PropertyQuery;

                switch (propertyType)
                {
                    case PropertyTypes.Lesson:
                        Lesson lesson = ConnectionInformation.Lesson;
                        return lesson.Properties.GetAsset(propertyQuery.PropertyName, new AssetData("", "", "", null)).Filename;

                    case PropertyTypes.Storyboard:
                    case PropertyTypes.Common:
                        // Storyboard and Common share one lookup here, reading the named asset
                        // from the storyboard's property bag, with empty strings as the default
                        // asset.
                        return currentStoryboard.Properties.GetAsset(propertyQuery.PropertyName, new AssetData("", "", "", null)).Filename;

                    case PropertyTypes.CommonChildren:
                    case PropertyTypes.Specific:
                    case PropertyTypes.CanvasGraphic:
                    case PropertyTypes.CanvasAction:
                        // Like the text path, this passes the caller's storyboard argument,
                        // possibly null, rather than the fallback storyboard.
                        string result = GetAssetFromQuery(graphichData, storyboard);
                        return result;
                }
                return "";
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                return "";
            }
        }
    }
}
