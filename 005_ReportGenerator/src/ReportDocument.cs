/*
 * Builds the body of a Word report for the current storyboard by filling a new main document from
 * report templates, and supplies the sizing, spacing, border and visibility helpers that the
 * template formatters rely on. ProcessStoryboard resets the shared static state (document, body,
 * media path, drawing ids, page width) and sets page size, margins, header and footer. It then
 * renders the "all" template, drops a trailing blank paragraph, renders the type-specific template
 * and moves the section properties to the end. The static fields are shared by every call, so one
 * report must finish before the next one begins. The hide and collapse checks walk element trees
 * recursively and decide whether a row or column is left out when its bound data is blank.
 */
using System;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Impression.Persistence;
using Microsoft.Win32;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;

namespace ReportGenerator
{
    public partial class ReportDocument
    {
        /// <summary>
        /// Fallback page width, in twentieths of a point, used by ContentWidth when GetPageSize has
        /// not set a width.
        /// </summary>
        const int PageWidth = 10000;
        const int PageHeight = 17000;
        const int PageMarginLeft = 500;
        const int PageMarginRight = 500;
        const int PageMarginTop = 500;
        const int PageMarginBottom = 500;
        /// <summary>
        /// Twentieths of a point per pixel at 96 DPI: 1440 per inch divided by 96 gives 15.
        /// </summary>
        const double DocumentSizePerPixel = 15;
        /// <summary>
        /// English Metric Units per pixel at 96 DPI: 914400 per inch divided by 96 gives 9525.
        /// </summary>
        const double EmuPerPixel = 9525;
        /// <summary>
        /// Holds the package passed to the most recent ProcessStoryboard call; each call overwrites
        /// it.
        /// </summary>
        static WordprocessingDocument _sourceDoc;
        /// <summary>
        /// Cell padding in twentieths of a point; 108 is 0.075 inch.
        /// </summary>
        const int DefaultCellPadding = 108;
        /// <summary>
        /// Border limits are in eighths of a point, so GetBorderSize keeps borders between a
        /// quarter point and 12 points.
        /// </summary>
        const int MinBorderSize = 2;
        const int MaxBorderSize = 96;
        const int MinimumAutoColumnWidth = 1;
        /// <summary>
        /// Usable width between the side margins, in twentieths of a point, never below 1. Example:
        /// Letter portrait gives 12240 - 500 - 500 = 11240.
        /// </summary>
        static int ContentWidth => Math.Max(1, (_pageWidth > 0 ? _pageWidth : PageWidth) - PageMarginLeft - PageMarginRight);

        /// <summary>
        /// Picks the page dimensions in twentieths of a point from the paper size and orientation,
        /// swapping width and height for landscape. It also stores the width in the shared
        /// _pageWidth that ContentWidth reads, so it must run before any content is laid out.
        /// </summary>
        static PageSize GetPageSize(ProjectData project)
        {
            PageSize size = new PageSize();
            var useLandscape = project.ReportSettings.Orientation == PageOrientation.Landscape;
            if (project.ReportSettings.PaperSize == PaperSizes.Letter)
            {
                size.Width = useLandscape ? UInt32Value.FromUInt32(15840U) : UInt32Value.FromUInt32(12240U); //11in
                size.Height = useLandscape ? UInt32Value.FromUInt32(12240U) : UInt32Value.FromUInt32(15840U); //8.5in
            }
            else if (project.ReportSettings.PaperSize == PaperSizes.A4)
            {
                size.Width = useLandscape ? UInt32Value.FromUInt32(16840U) : UInt32Value.FromUInt32(11906U); //29.7cm
                size.Height = useLandscape ? UInt32Value.FromUInt32(11906U) : UInt32Value.FromUInt32(16840U); //21cm
            }

            // A paper size other than Letter or A4 leaves Width and Height unset, so only the
            // orientation is written and the page width falls back to PageWidth.
            size.Orient = useLandscape ? PageOrientationValues.Landscape : PageOrientationValues.Portrait;
            _pageWidth = (int)(size.Width?.Value ?? UInt32Value.FromUInt32(PageWidth));
            return size;
        }

        /// <summary>
        /// WordprocessingML expects the body-level section properties to be the body's last child.
        /// They are appended before any content is rendered, so they are moved behind it once
        /// rendering is done.
        /// </summary>
        static void MoveSectionPropertiesToEnd()
        {
            var sectionProperties = _body?.Elements<SectionProperties>().FirstOrDefault();
            if (sectionProperties != null && sectionProperties.NextSibling() != null)
            {
                sectionProperties.Remove();
                _body.Append(sectionProperties);
            }
        }

        /// <summary>
        /// Normalizes a color string to the six hex digits Word uses. "#80FF0000" has eight digits
        /// after the '#', loses its first two and becomes "FF0000". Blank input or any other
        /// length, such as "#ABC", returns the fallback.
        /// </summary>
        static string ToOpenXmlColor(string color, string fallback = "FFFFFF")
        {
            if (string.IsNullOrWhiteSpace(color))
            {
                return fallback;
            }

            var normalized = color.Trim().TrimStart('#');
            if (normalized.Length == 8)
            {
                normalized = normalized.Substring(2);
            }

            return normalized.Length == 6 ? normalized : fallback;
        }

        /// <summary>
        /// Post-increment hands out the current id and then advances it, so the first drawing after
        /// ProcessStoryboard resets the counter gets id 1 and every later call gets a new id.
        /// </summary>
        static UInt32Value GetNextDrawingId()
        {
            return UInt32Value.FromUInt32(_nextDrawingId++);
        }

        /// <summary>
        /// Margin widths are stored as strings; a missing or unparsable value counts as 0 instead
        /// of throwing.
        /// </summary>
        static int GetMarginWidth(StringValue width)
        {
            var widthValue = width?.Value;
            return int.TryParse(widthValue, out var parsed) ? parsed : 0;
        }

        /// <summary>
        /// Converts points to the eighths of a point used for border sizes, clamped to 2..96.
        /// Example: 1 point gives 8, 20 points gives 160, which is capped at 96, and zero or
        /// negative input means no border.
        /// </summary>
        static uint GetBorderSize(int borderPoints)
        {
            if (borderPoints <= 0) return 0;
            return (uint)Math.Min(MaxBorderSize, Math.Max(MinBorderSize, borderPoints * 8));
        }

        /// <summary>
        /// Turns the clamped border size into twentieths of a point, rounded up so layout never
        /// undercounts. Example: 1 point gives size 8, so 8 * 20 / 8 = 20.
        /// </summary>
        static int GetBorderThickness(int borderPoints)
        {
            return (int)Math.Ceiling((double)GetBorderSize(borderPoints) * 20 / 8);
        }

        /// <summary>
        /// Fits a graphic to its requested size. With both dimensions set they are used as given;
        /// with only one, the other follows the height/width ratio of the rendered size. The ratio
        /// is read before width or height change. Example: rendered 200x100 with requested width
        /// 400 gives 400x200.
        /// </summary>
        static void ApplyCustomDimensions(GraphicData graphicData, ref double width, ref double height, out bool hasCustomDimensions)
        {
            var requestedWidth = Math.Max(0, graphicData.CustomWidth);
            var requestedHeight = Math.Max(0, graphicData.CustomHeight);
            var renderedRatio = height / width;
            hasCustomDimensions = requestedWidth > 0 || requestedHeight > 0;

            if (requestedWidth > 0 && requestedHeight > 0)
            {
                width = requestedWidth;
                height = requestedHeight;
            }
            else if (requestedWidth > 0)
            {
                width = requestedWidth;
                height = requestedWidth * renderedRatio;
            }
            else if (requestedHeight > 0)
            {
                width = requestedHeight / renderedRatio;
                height = requestedHeight;
            }
        }

        /// <summary>
        /// Total left and right cell margin in twentieths of a point. For each side the larger of
        /// the physical (left/right) and logical (start/end) value is taken, so a margin written
        /// either way is counted once. A cell without margins gives 0.
        /// </summary>
        static int GetHorizontalCellMargin(TableCell cell)
        {
            var margin = cell?.TableCellProperties?.GetFirstChild<TableCellMargin>();
            if (margin == null) return 0;

            var left = GetMarginWidth(margin.LeftMargin?.Width);
            var right = GetMarginWidth(margin.RightMargin?.Width);
            var start = GetMarginWidth(margin.StartMargin?.Width);
            var end = GetMarginWidth(margin.EndMargin?.Width);

            return Math.Max(left, start) + Math.Max(right, end);
        }

        /// <summary>
        /// Placeholder paragraph with no spacing and an exact line height of one twentieth of a
        /// point, so it takes almost no vertical room.
        /// </summary>
        static DocumentFormat.OpenXml.Wordprocessing.Paragraph CreateZeroSpacingParagraph()
        {
            return new DocumentFormat.OpenXml.Wordprocessing.Paragraph(
                 new ParagraphProperties(
                     new SpacingBetweenLines
                     {
                         Before = "0",
                         After = "0",
                         Line = "1",
                         LineRule = LineSpacingRuleValues.Exact
                     }),
                 new Run(new Text("")));
        }

        /// <summary>
        /// Same almost invisible paragraph, but it adds spaceAfter twentieths of a point below it;
        /// negative input becomes 0.
        /// </summary>
        static DocumentFormat.OpenXml.Wordprocessing.Paragraph CreateSpacingParagraph(int spaceAfter)
        {
            return new DocumentFormat.OpenXml.Wordprocessing.Paragraph(
                 new ParagraphProperties(
                     new SpacingBetweenLines
                     {
                         Before = "0",
                         After = string.Format("{0}", Math.Max(0, spaceAfter)),
                         Line = "1",
                         LineRule = LineSpacingRuleValues.Exact
                     }),
                 new Run(new Text("")));
        }

        /// <summary>
        /// Makes Word keep the table just added on one page with what follows. Each row is marked
        /// as unsplittable and each paragraph in it gets KeepNext. Only a table that is the
        /// container's last child is affected; anything else at the end is left alone.
        /// </summary>
        static void KeepPreviousTableWithNext(OpenXmlElement container)
        {
            // Only keep the table that was just added by the current formatter pass.
            var previousTable = container?.ChildElements.LastOrDefault() as Table;
            if (previousTable == null) return;

            foreach (var row in previousTable.Elements<TableRow>())
            {
                SetRowCantSplit(row);

                foreach (var paragraph in row.Descendants<DocumentFormat.OpenXml.Wordprocessing.Paragraph>())
                {
                    if (paragraph.ParagraphProperties == null)
                    {
                        paragraph.ParagraphProperties = new ParagraphProperties();
                    }

                    paragraph.ParagraphProperties.KeepNext = new KeepNext();
                }
            }
        }

        /// <summary>
        /// Any existing CantSplit is removed before a new one is prepended, so the row ends up with
        /// exactly one CantSplit and no duplicates.
        /// </summary>
        static void SetRowCantSplit(TableRow row)
        {
            if (row == null) return;

            var rowProperties = row.GetFirstChild<TableRowProperties>();
            if (rowProperties == null)
            {
                rowProperties = new TableRowProperties();
                row.PrependChild(rowProperties);
            }

            rowProperties.RemoveAllChildren<CantSplit>();
            rowProperties.PrependChild(new CantSplit());
        }

        /// <summary>
        /// A row is hidden either when it opts in and all of its bound content is blank, or when
        /// any element in it, at any depth, asks for its ancestor to be hidden on empty data.
        /// </summary>
        static bool ShouldHideRowElement(RowElement rowElement, Storyboard storyboard)
        {
            if (rowElement == null) return false;

            if (rowElement.HideWhenAllPropertiesEmpty && RowContentIsEmpty(rowElement, storyboard))
            {
                return true;
            }

            return ContainsTriggeredAncestorHideElement(rowElement.Children, storyboard);
        }

        /// <summary>
        /// Returns true only when the row has at least one bound paragraph or graphic and none of
        /// them has a value. A row with no bound content is never treated as empty.
        /// </summary>
        static bool RowContentIsEmpty(RowElement rowElement, Storyboard storyboard)
        {
            int boundContentCount = 0;
            int populatedContentCount = 0;
            InspectRowContent(rowElement.Children, storyboard, ref boundContentCount, ref populatedContentCount);

            return boundContentCount > 0 && populatedContentCount == 0;
        }

        /// <summary>
        /// Counts bound elements and bound elements with a value, recursing into every container.
        /// Paragraphs count only when they have data entries, and graphics only when they have a
        /// property type.
        /// </summary>
        static void InspectRowContent(DocumentFormatCollection collection, Storyboard storyboard, ref int bound, ref int populated)
        {
            if (collection == null) return;

            foreach (var element in collection)
            {
                if (element is ParagraphElement paragraphElement && paragraphElement.ParagraphDataCollection.Count > 0)
                {
                    bound++;
                    if (!ParagraphHasAllPropertiesEmpty(paragraphElement, storyboard))
                    {
                        populated++;
                    }
                }

                if (element is GraphicElement graphicElement
                    && graphicElement.CurrentGraphicData != null
                    && graphicElement.CurrentGraphicData.PropertyType != PropertyTypes.None)
                {
                    bound++;
                    if (!GraphicHasEmptyPropertyValue(graphicElement, storyboard))
                    {
                        populated++;
                    }
                }

                if (element is iDocumentContainer container)
                {
                    InspectRowContent(container.Children, storyboard, ref bound, ref populated);
                }
            }
        }

        /// <summary>
        /// True when every data entry of the paragraph resolves to blank text. A paragraph with no
        /// entries also returns true, but InspectRowContent never calls this for those.
        /// </summary>
        static bool ParagraphHasAllPropertiesEmpty(ParagraphElement paragraphElement, Storyboard storyboard)
        {
            if (paragraphElement == null) return true;

            foreach (var paragraphData in paragraphElement.ParagraphDataCollection)
            {
                if (!string.IsNullOrWhiteSpace(GetTextPropertyValue(paragraphData, storyboard)))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Returns the columns in display order. ToList makes a new list, so shuffling never
        /// reorders the template's own children.
        /// </summary>
        static List<iDocumentElement> GetColumnsForRender(RowElement rowElement)
        {
            var columns = rowElement.Children.ToList();

            if (!rowElement.RandomizeColumns || columns.Count <= 1)
            {
                return columns;
            }

            // Fisher-Yates shuffle on the shared Random. The lock keeps concurrent renders from
            // using the Random instance at the same time, since it is not thread-safe.
            lock (_randomLock)
            {
                for (var i = columns.Count - 1; i > 0; i--)
                {
                    var swapIndex = _random.Next(i + 1);
                    var temp = columns[i];
                    columns[i] = columns[swapIndex];
                    columns[swapIndex] = temp;
                }
            }

            return columns;
        }

        /// <summary>
        /// A column collapses when any element inside it is set to hide its column on empty data
        /// and that data is empty.
        /// </summary>
        static bool ShouldCollapseColumn(ColumnElement column, Storyboard storyboard)
        {
            if (column == null) return false;
            return ContainsTriggeredColumnHideElement(column.Children, storyboard);
        }

        static bool ContainsTriggeredColumnHideElement(DocumentFormatCollection collection, Storyboard storyboard)
        {
            if (collection == null) return false;

            foreach (var element in collection)
            {
                if (element is ParagraphElement paragraphElement && paragraphElement.HideColumnWhenAnyPropertyEmpty &&
                    ParagraphHasEmptyPropertyValue(paragraphElement, storyboard))
                {
                    return true;
                }

                if (element is GraphicElement graphicElement && graphicElement.HideColumnWhenPropertyEmpty &&
                    GraphicHasEmptyPropertyValue(graphicElement, storyboard))
                {
                    return true;
                }

                // Nested ColumnElements are skipped, so a hide flag inside an inner column
                // collapses only that inner column and not this one.
                if (element is iDocumentContainer container && !(element is ColumnElement) &&
                    ContainsTriggeredColumnHideElement(container.Children, storyboard))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Column widths are percentages of 100. Columns with a width keep it, and the rest share
        /// what remains evenly. Example: widths 25, 0, 0 give (100 - 25) / 2 = 37 for each auto
        /// column, since integer division drops the remainder. If the fixed widths reach 100 or
        /// more, auto columns get MinimumAutoColumnWidth.
        /// </summary>
        static Dictionary<ColumnElement, int> ResolveColumnWidths(List<iDocumentElement> columns)
        {
            var widths = new Dictionary<ColumnElement, int>();
            var assignedWidth = 0;
            var unassignedColumnCount = 0;

            foreach (var element in columns)
            {
                if (!(element is ColumnElement column)) continue;
                if (column.Width > 0)
                {
                    assignedWidth += column.Width;
                }
                else
                {
                    unassignedColumnCount++;
                }
            }

            var autoWidth = unassignedColumnCount > 0
                ? Math.Max(MinimumAutoColumnWidth, (100 - assignedWidth) / unassignedColumnCount)
                : MinimumAutoColumnWidth;

            foreach (var element in columns)
            {
                if (!(element is ColumnElement column)) continue;
                widths[column] = column.Width > 0 ? column.Width : autoWidth;
            }

            return widths;
        }

        /// <summary>
        /// Uses the resolved width when there is one; otherwise the column's own width, or the
        /// minimum if none is set.
        /// </summary>
        static int GetColumnWidth(ColumnElement column, Dictionary<ColumnElement, int> resolvedWidths)
        {
            if (resolvedWidths != null && resolvedWidths.TryGetValue(column, out var resolvedWidth))
            {
                return resolvedWidth;
            }

            return column.Width > 0 ? column.Width : MinimumAutoColumnWidth;
        }

        /// <summary>
        /// Sums the widths of the columns still being rendered; non-column elements add nothing.
        /// </summary>
        static int GetTotalColumnWidth(List<iDocumentElement> columns, Dictionary<ColumnElement, int> resolvedWidths)
        {
            var total = 0;
            foreach (var element in columns)
            {
                if (element is ColumnElement column)
                {
                    total += GetColumnWidth(column, resolvedWidths);
                }
            }

            return total;
        }

        /// <summary>
        /// Rescales a column so that the columns still shown fill the full width after others are
        /// collapsed. Example: original 20, full 100, rendered 80 gives 20 * 100 / 80 = 25. A
        /// rendered total of 0 or one equal to the full width leaves the width as it is.
        /// </summary>
        static int GetScaledColumnWidth(ColumnElement column, Dictionary<ColumnElement, int> resolvedWidths, int fullWidth, int renderedWidth)
        {
            var originalWidth = GetColumnWidth(column, resolvedWidths);
            if (renderedWidth <= 0 || renderedWidth == fullWidth)
            {
                return originalWidth;
            }

            return Math.Max(MinimumAutoColumnWidth, originalWidth * fullWidth / renderedWidth);
        }

        /// <summary>
        /// Unlike the column check, this search also descends into columns, so a flag at any depth
        /// of a row can hide the row.
        /// </summary>
        static bool ContainsTriggeredAncestorHideElement(DocumentFormatCollection collection, Storyboard storyboard)
        {
            if (collection == null) return false;

            foreach (var element in collection)
            {
                if (element is ParagraphElement paragraphElement && paragraphElement.HideAncestorWhenAnyPropertyEmpty &&
                    ParagraphHasEmptyPropertyValue(paragraphElement, storyboard))
                {
                    return true;
                }

                if (element is GraphicElement graphicElement && graphicElement.HideAncestorWhenPropertyEmpty &&
                    GraphicHasEmptyPropertyValue(graphicElement, storyboard))
                {
                    return true;
                }

                if (element is iDocumentContainer container &&
                    ContainsTriggeredAncestorHideElement(container.Children, storyboard))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// True as soon as any data entry resolves to blank text, or when a report token in the
        /// paragraph's own text would produce nothing.
        /// </summary>
        static bool ParagraphHasEmptyPropertyValue(ParagraphElement paragraphElement, Storyboard storyboard)
        {
            if (paragraphElement == null) return false;

            foreach (var paragraphData in paragraphElement.ParagraphDataCollection)
            {
                if (string.IsNullOrWhiteSpace(GetTextPropertyValue(paragraphData, storyboard)))
                {
                    return true;
                }
            }

            if (ParagraphHasEmptyCustomReportToken(paragraphElement, storyboard))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Evaluates only the first recognised token kind found in the paragraph text, in the order
        /// missing media, text table, assets table. Matching ignores case, and text without any of
        /// these tokens is never treated as empty.
        /// </summary>
        static bool ParagraphHasEmptyCustomReportToken(ParagraphElement paragraphElement, Storyboard storyboard)
        {
            if (paragraphElement == null || string.IsNullOrWhiteSpace(paragraphElement.Text))
            {
                return false;
            }

            var paragraphText = paragraphElement.Text;
            var sourceStoryboard = storyboard ?? ConnectionInformation.Storyboard;

            if (paragraphText.IndexOf("%MISSING_MEDIA%", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                var detokenizer = new Detokenizer(
                    ConnectionInformation.CoreInfo.ActiveLesson.Tokens,
                    storyboard);
                return string.IsNullOrWhiteSpace(detokenizer.DetokenizeString("%MISSING_MEDIA%"));
            }

            if (paragraphText.IndexOf("%TEXT_TABLE%", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return GetTextTableRows(sourceStoryboard).Count == 0;
            }

            // The suffix after "%ASSETS_TABLE_" is captured as extensions; for example
            // "%ASSETS_TABLE_PNG_JPG%" captures "PNG_JPG", and a plain "%ASSETS_TABLE%" leaves the
            // group empty.
            var assetsTableMatch = System.Text.RegularExpressions.Regex.Match(
                paragraphText,
                "%ASSETS_TABLE(?:_(?<extensions>[A-Za-z0-9_]+))?%",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            if (assetsTableMatch.Success)
            {
                return GetAssetTableRowCount(sourceStoryboard, assetsTableMatch.Groups["extensions"]) == 0;
            }

            return false;
        }

        /// <summary>
        /// Asks the connector for a rendered image of the storyboard canvas. A missing connector,
        /// missing lesson or storyboard id, a null result or any exception all give an empty
        /// string, so callers only need to test for empty. Scales below 1 are raised to 1.
        /// </summary>
        static string GetCanvasImageFile(Storyboard storyboard, int scale)
        {
            try
            {
                if (ConnectionInformation.Connector == null)
                {
                    return string.Empty;
                }

                // The storyboard passed in takes precedence; otherwise the current storyboard's id
                // is used.
                var sbId = storyboard?.SBID ?? ConnectionInformation.Storyboard?.SBID ?? string.Empty;
                var lessonId = ConnectionInformation.Lesson?.LessonID ?? string.Empty;
                if (string.IsNullOrWhiteSpace(sbId) || string.IsNullOrWhiteSpace(lessonId))
                {
                    return string.Empty;
                }

                return ConnectionInformation.Connector.GetCanvasImage(lessonId, sbId, scale < 1 ? 1 : scale) ?? string.Empty;
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Graphics with no bound property never count as empty, so they cannot trigger hiding.
        /// </summary>
        static bool GraphicHasEmptyPropertyValue(GraphicElement graphicElement, Storyboard storyboard)
        {
            if (graphicElement?.CurrentGraphicData == null || graphicElement.CurrentGraphicData.PropertyType == PropertyTypes.None)
            {
                return false;
            }

            return string.IsNullOrWhiteSpace(GetAssetPropertyValue(graphicElement.CurrentGraphicData, storyboard));
        }

        /// <summary>
        /// Renders a report for the current storyboard using the given template. The shared fields
        /// are reset first because every other helper reads them, and the main part gets a new
        /// Document, so earlier body content is replaced.
        /// </summary>
        public static void ProcessStoryboard(ProjectData project, DocumentTemplate template, WordprocessingDocument sourceDoc, string mediaPath)
        {
            _sourceDoc = sourceDoc;
            _mainDocumentPart = sourceDoc.MainDocumentPart;
            _mediaPath = mediaPath;
            _nextDrawingId = 1U;
            var templateCollection = template?.DocumentFormatCollection;
            _document = _mainDocumentPart.Document = new DocumentFormat.OpenXml.Wordprocessing.Document();
            _body = _document.AppendChild(new Body());

            PageSize pageSize = GetPageSize(project);
            PageMargin pageMargin = new PageMargin
            {
                Left = PageMarginLeft,
                Bottom = PageMarginBottom,
                Top = PageMarginTop,
                Right = PageMarginRight
            };

            SectionProperties sectionProperties = _body.Descendants<SectionProperties>().FirstOrDefault();

            //Make sure there is a default sectionProperties
            if (sectionProperties == null)
            {
                sectionProperties = new SectionProperties();
                sectionProperties.AppendChild(pageSize);
                sectionProperties.AppendChild(pageMargin);
                _body.Append(sectionProperties);
            }
            else
            {
                sectionProperties.AppendChild(pageSize);
                sectionProperties.AppendChild(pageMargin);
            }

            // The header/footer margin setting is in inches; 1440 twentieths of a point per inch
            // turns 0.5 into 720.
            pageMargin.Header = UInt32Value.FromUInt32((uint)(1440 * project.ReportSettings.HeaderFooterMargin));
            pageMargin.Footer = UInt32Value.FromUInt32((uint)(1440 * project.ReportSettings.HeaderFooterMargin));

            // Headers and footers are built before any body content and do not depend on whether a
            // template is given.
            if (project.ReportSettings.UseHeader)
            {
                ProcessHeader(project.Header);
            }

            if (project.ReportSettings.UseFooter)
            {
                ProcessFooter(project.Footer);
            }

            // Without a template, only page setup, header and footer are written, but proofing and
            // the section-properties order are still finalized.
            if (templateCollection == null)
            {
                MarkProofingDirty();
                MoveSectionPropertiesToEnd();
                return;
            }

            Storyboard storyboard = ConnectionInformation.Storyboard;
            var templates = project.Templates;
            // Storyboard types are compared without regard to case.
            bool matchingTemplate = template.StoryboardType?.ToLower() == storyboard.SBType?.ToLower();

            var usableAllTemplate = templates.Find(x => x.StoryboardType?.ToLower() == "all");
            // A storyboard type on the exclusion list skips both the "all" template and the
            // type-specific template.
            bool excluded = ProjectVariables.ProjectData.ReportSettings.AllTemplateExclusions.Contains(storyboard.SBType, StringComparer.OrdinalIgnoreCase);

            if (usableAllTemplate != null && !excluded)
            {
                // When the given template does not match this storyboard type and the "all"
                // template has no page break of its own, a page break is appended. It goes into a
                // new collection, so the stored "all" template is not changed.
                if (!matchingTemplate && !usableAllTemplate.DocumentFormatCollection.ContainsPageBreakElement())
                {
                    ProcessFormatCollection(new DocumentFormatCollection(usableAllTemplate.DocumentFormatCollection) { new PageBreakElement() }, _mainDocumentPart, _body, null, storyboard);
                }
                else
                {
                    ProcessFormatCollection(usableAllTemplate.DocumentFormatCollection, _mainDocumentPart, _body, null, storyboard);
                }
            }

            // The "all" template may end with a blank paragraph. Only a direct body paragraph with
            // no visible text, drawing or break is removed, so the next content starts without a
            // gap.
            var lastParagraph = _body.Elements<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().LastOrDefault();
            if (lastParagraph != null)
            {
                if (!lastParagraph.Descendants<Run>().Any(run => !string.IsNullOrWhiteSpace(run.InnerText))
                    && !lastParagraph.Descendants<DocumentFormat.OpenXml.Wordprocessing.Drawing>().Any()
                    && !lastParagraph.Descendants<DocumentFormat.OpenXml.Wordprocessing.Break>().Any())
                {
                    lastParagraph.Remove();
                }
            }

            // The given template is rendered only when its type matches the storyboard. Unlike the
            // "all" template, it is passed no storyboard argument.
            if (matchingTemplate && !excluded)
            {
                ProcessFormatCollection(templateCollection, _mainDocumentPart, _body, null);
            }
            MarkProofingDirty();
            MoveSectionPropertiesToEnd();
        }

        /// <summary>
        /// Same rendering, but the type-specific template is looked up in the project's templates
        /// instead of being passed in. No page break is added after the "all" template here.
        /// </summary>
        public static void ProcessStoryboard(ProjectData project, WordprocessingDocument sourceDoc, string mediaPath)
        {
            _sourceDoc = sourceDoc;
            _mainDocumentPart = sourceDoc.MainDocumentPart;
            _mediaPath = mediaPath;
            _nextDrawingId = 1U;
            _document = _mainDocumentPart.Document = new DocumentFormat.OpenXml.Wordprocessing.Document();
            _body = _document.AppendChild(new Body());

            PageSize pageSize = GetPageSize(project);
            PageMargin pageMargin = new PageMargin
            {
                Left = PageMarginLeft,
                Bottom = PageMarginBottom,
                Top = PageMarginTop,
                Right = PageMarginRight
            };

            SectionProperties sectionProperties = _body.Descendants<SectionProperties>().FirstOrDefault();

            //Make sure there is a default sectionProperties
            if (sectionProperties == null)
            {
                sectionProperties = new SectionProperties();
                sectionProperties.AppendChild(pageSize);
                sectionProperties.AppendChild(pageMargin);
                _body.Append(sectionProperties);
            }
            else
            {
                sectionProperties.AppendChild(pageSize);
                sectionProperties.AppendChild(pageMargin);
            }

            pageMargin.Header = UInt32Value.FromUInt32((uint)(1440 * project.ReportSettings.HeaderFooterMargin));
            pageMargin.Footer = UInt32Value.FromUInt32((uint)(1440 * project.ReportSettings.HeaderFooterMargin));

            if (project.ReportSettings.UseHeader)
            {
                ProcessHeader(project.Header);
            }

            if (project.ReportSettings.UseFooter)
            {
                ProcessFooter(project.Footer);
            }

            Storyboard storyboard = ConnectionInformation.Storyboard;
            var templates = project.Templates;
            // Find returns the first template whose type matches, ignoring case, so later
            // templates of the same type are not used.
            var matchingTemplate = templates.Find(x => x.StoryboardType?.ToLower() == storyboard.SBType?.ToLower());
            var usableAllTemplate = templates.Find(x => x.StoryboardType?.ToLower() == "all");
            bool excluded = ProjectVariables.ProjectData.ReportSettings.AllTemplateExclusions.Contains(storyboard.SBType, StringComparer.OrdinalIgnoreCase);

            if (usableAllTemplate != null && !excluded)
            {
                ProcessFormatCollection(usableAllTemplate.DocumentFormatCollection, _mainDocumentPart, _body, null, storyboard);
            }

            // Same removal of a trailing blank paragraph as in the overload above, done before the
            // type-specific template is added.
            var lastParagraph = _body.Elements<DocumentFormat.OpenXml.Wordprocessing.Paragraph>().LastOrDefault();
            if (lastParagraph != null)
            {
                if (!lastParagraph.Descendants<Run>().Any(run => !string.IsNullOrWhiteSpace(run.InnerText))
                    && !lastParagraph.Descendants<DocumentFormat.OpenXml.Wordprocessing.Drawing>().Any()
                    && !lastParagraph.Descendants<DocumentFormat.OpenXml.Wordprocessing.Break>().Any())
                {
                    lastParagraph.Remove();
                }
            }

            if (matchingTemplate != null && !excluded)
            {
                ProcessFormatCollection(matchingTemplate.DocumentFormatCollection, _mainDocumentPart, _body, null);
            }

            // Proofing is marked dirty and the section properties are moved to the end only after
            // all content is in the body; moving them earlier would leave later content behind
            // them.
            MarkProofingDirty();
            MoveSectionPropertiesToEnd();
        }
    }
}
