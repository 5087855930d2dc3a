/*
 * Builds the Word (Open XML) markup for one inline picture, sizes it from the available width and
 * the image's intrinsic size, and appends it in a new paragraph to a caller-supplied container
 * such as a table cell. AddImageToContainer does the work in order: it sets the vertical alignment
 * on a table-cell parent, computes the extent, builds the drawing tree, and wraps it in a
 * paragraph whose justification, spacing and indentation come from the alignment and margin
 * arguments. The enum mappers turn the caller's alignment values into Word values. GetLocationText
 * separately turns a storyboard id from the current lesson into display text.
 */
using System;
using System.Linq;
using System.Windows.Documents;
using Drawing = DocumentFormat.OpenXml.Drawing;
using Word = DocumentFormat.OpenXml.Wordprocessing;
using Impression.Persistence;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using RichTextBoxToolBar;
using System.Windows;
using System.IO.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using System.Windows.Controls;

namespace ReportGenerator
{
    public partial class ReportDocument
    {
        /// <summary>
        /// These fields are static, so they are shared by all ReportDocument instances and by every
        /// call in this partial class rather than held per object.
        /// </summary>
        private static MainDocumentPart _mainDocumentPart = null;
        private static Document _document = null;
        private static Body _body = null;
        private static string _mediaPath = String.Empty;
        private static uint _nextDrawingId = 1U;
        private static readonly Random _random = new Random();
        private static readonly object _randomLock = new object();
        private static int _pageWidth = 0;

        /// <summary>
        /// Sets an extent-like element (anything with Cx and Cy, resolved at run time through
        /// dynamic) to a fixed width of 5,715,000 EMU and scales Cy to keep the aspect ratio. For
        /// example, 2,000,000 by 1,000,000 becomes 5,715,000 by 2,857,500. Cx must be non-zero for
        /// the ratio to mean anything.
        /// </summary>
        private static void UpdateExtent(dynamic inlineElement)
        {
            // Both values are read as double before dividing so the ratio keeps its fraction;
            // dividing the longs directly would truncate it.
            double cx = inlineElement.Cx;
            double cy = inlineElement.Cy;
            const double emu = 5.715e6; // this seems to work about right with the printing
            double newCy = (cy / cx) * emu;
            inlineElement.Cx = (long)Math.Round(emu);
            inlineElement.Cy = (long)Math.Round(newCy);
        }

        /// <summary>
        /// Creates one inline picture that refers to an image part by relationshipId, sized to fit
        /// availableWidth less the horizontal margins, and appends it to parent inside a new
        /// paragraph. Negative margins are treated as 0 throughout.
        /// </summary>
        static void AddImageToContainer(OpenXmlElement parent,
                                        string relationshipId,
                                        double iHeight, double iWidth,          // intrinsic image size
                                        int availableWidth,                    // available width (px)
                                        bool forceDimension = false,
                                        GraphicHorizontalAlignment horizontalAlignment = GraphicHorizontalAlignment.Left,
                                        GraphicVerticalAlignment verticalAlignment = GraphicVerticalAlignment.Top,
                                        int marginLeft = 0, int marginTop = 0,
                                        int marginRight = 0, int marginBottom = 0)
        {
            // The same id is written both to docPr and to the picture's non-visual properties
            // below, so the two match for this drawing.
            UInt32Value drawingId = GetNextDrawingId();
            // Used to derive the height from the width; iWidth must be non-zero.
            double ratio = iHeight / iWidth;

            // apply table-cell vertical alignment before inserting the picture
            if (parent is Word.TableCell cell)
                SetTableCellVerticalAlignment(cell, verticalAlignment);

            // subtract margins from the available width
            double usable = Math.Max(1, availableWidth 
                                        - Math.Max(0, marginLeft) 
                                        - Math.Max(0, marginRight));
            // The usable width is clamped to at least 1 above, so this stays positive even when
            // the margins exceed availableWidth. The pixel count is divided by
            // DocumentSizePerPixel and then scaled by EmuPerPixel to give the full-width extent in
            // EMU.
            double pxToEmu = EmuPerPixel * (usable / DocumentSizePerPixel);

            // Choose width in EMU
            double cx = pxToEmu;
            // The default fills the usable width and takes the height from the ratio.
            double cy = ratio * cx;
            double originalWidth = pxToEmu;

            // Both branches compare iWidth directly with the EMU width, so the cap only holds if
            // iWidth and iHeight are in EMU too. Example with a usable width of 6,000,000: an
            // image of 3,000,000 by 1,500,000 stays 3,000,000 by 1,500,000 in either branch, while
            // one of 9,000,000 by 4,500,000 becomes 6,000,000 by 3,000,000.
            if (forceDimension)
            {
                cx = Math.Min(iWidth, originalWidth);
                cy = ratio * cx;
            }
            else if (cx > iWidth)
            {
                // never enlarge beyond the intrinsic size
                cx = iWidth;
                cy = iHeight;
            }

            // The width and height go into both wp:extent and the a:xfrm extents, so the layout
            // size and the shape size agree. The casts to long drop any fraction of an EMU.
            Word.Drawing drawing = new Word.Drawing(
                new DocumentFormat.OpenXml.Drawing.Wordprocessing.Inline(
                    new DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent()
                    {
                        Cx = (Int64Value)(long)cx,
                        Cy = (Int64Value)(long)cy
                    },
                    new DocumentFormat.OpenXml.Drawing.Wordprocessing.EffectExtent()
                    {
                        LeftEdge = (Int64Value)0L,
                        TopEdge = (Int64Value)0L,
                        RightEdge = (Int64Value)0L,
                        BottomEdge = (Int64Value)0L
                    },
                    new DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties(){ Id = drawingId, Name = "Picture 1" }, 
                    new DocumentFormat.OpenXml.Drawing.Wordprocessing.NonVisualGraphicFrameDrawingProperties(
                        new DocumentFormat.OpenXml.Drawing.GraphicFrameLocks()
                        {
                            NoChangeAspect = (BooleanValue)true,
                            NoResize = (BooleanValue)false,
                            NoSelection = (BooleanValue)false
                        }
                    ), 
                    new DocumentFormat.OpenXml.Drawing.Graphic(
                        new DocumentFormat.OpenXml.Drawing.GraphicData(
                            new DocumentFormat.OpenXml.Drawing.Pictures.Picture(
                                new DocumentFormat.OpenXml.Drawing.Pictures.NonVisualPictureProperties(
                                    new DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties()
                                    {
                                        Id = drawingId,
                                        Name = "image.png"
                                    },
                                    new DocumentFormat.OpenXml.Drawing.Pictures.NonVisualPictureDrawingProperties()
                                ),
                                new DocumentFormat.OpenXml.Drawing.Pictures.BlipFill(
                                    new DocumentFormat.OpenXml.Drawing.Blip(
                                        new DocumentFormat.OpenXml.Drawing.BlipExtensionList(
                                            new DocumentFormat.OpenXml.Drawing.BlipExtension(){ Uri = "{28A0092B-C50C-407E-A947-70E740481C1C}" }))
                                    {
                                        // Embed must be the relationship id of an image part
                                        // reachable from the part that will hold this paragraph,
                                        // or the picture has no data to show.
                                        Embed = (StringValue)relationshipId,
                                        CompressionState = (EnumValue<DocumentFormat.OpenXml.Drawing.BlipCompressionValues>)DocumentFormat.OpenXml.Drawing.BlipCompressionValues.Print
                                    },
                                    new DocumentFormat.OpenXml.Drawing.Stretch(new DocumentFormat.OpenXml.Drawing.FillRectangle())),
                                new DocumentFormat.OpenXml.Drawing.Pictures.ShapeProperties(
                                    new DocumentFormat.OpenXml.Drawing.Transform2D(
                                        new DocumentFormat.OpenXml.Drawing.Offset()
                                        {
                                            X = 0L,
                                            Y = 0L
                                        },
                                        new DocumentFormat.OpenXml.Drawing.Extents{ Cx = (Int64Value)(long)cx,
                                                                                    Cy = (Int64Value)(long)cy }),
                                    new DocumentFormat.OpenXml.Drawing.PresetGeometry(new DocumentFormat.OpenXml.Drawing.AdjustValueList())
                                    {
                                        Preset = DocumentFormat.OpenXml.Drawing.ShapeTypeValues.Rectangle
                                    }))
                        )
                        {
                            // This URI marks the graphic data as a picture, which lets consumers
                            // read the pic:pic child.
                            Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"
                        }
                    )
                )
                {
                    // Zero distances on all sides, so no extra gap is added around the picture in
                    // its line.
                    DistanceFromTop = (UInt32Value)0u,
                    DistanceFromBottom = (UInt32Value)0u,
                    DistanceFromLeft = (UInt32Value)0u,
                    DistanceFromRight = (UInt32Value)0u
                });

            // The paragraph carries the placement. Justification comes from horizontalAlignment,
            // the top and bottom margins become spacing before and after, and the left and right
            // margins become indentation, each clamped to 0. Word reads w:spacing and w:ind in
            // twentieths of a point.
            var pPr = new Word.ParagraphProperties();

            pPr.Append(new Word.Justification { Val = GetJustificationValue(horizontalAlignment) });
            pPr.Append(new Word.SpacingBetweenLines { Before = string.Format("{0}", Math.Max(0, marginTop)), After = string.Format("{0}", Math.Max(0, marginBottom)) });
            pPr.Append(new Word.Indentation { Left = string.Format("{0}", Math.Max(0, marginLeft)), Right = string.Format("{0}", Math.Max(0, marginRight)) });
            // Both the paragraph mark here and the run below use w:sz of 2 (half-points, so 1
            // point), so text metrics add as little height as possible around the picture.
            pPr.Append(new Word.ParagraphMarkRunProperties(new Word.FontSize { Val = "2" }));

            var oRun = new Word.Run(new Word.RunProperties(new Word.FontSize { Val = "2" }), drawing);
            Word.Paragraph para = new Word.Paragraph(
                                      pPr,
                                      oRun);

            // The chain of Where checks below skips any run, inline or nested element that lacks
            // the next expected child, so a partial tree is passed over instead of raising a null
            // reference. Each element reached is handed to UpdateExtent.
            if (para != null)
            {
                var drawings2 = para.ChildElements
                    .Where(e => e is Word.Run)
                    .Where(r => r.GetFirstChild<DocumentFormat.OpenXml.Office.Drawing.Drawing>() != null)
                    .Select(r => r.GetFirstChild<DocumentFormat.OpenXml.Office.Drawing.Drawing>())
                    .Where(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.Wordprocessing.Inline>() != null)
                    .Select(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.Wordprocessing.Inline>());

                // Materialised once, so the same inline list serves both the extent loop and the
                // second query.
                var inlines = drawings2.ToArray();

                foreach (var inline in inlines)
                {
                    UpdateExtent(inline.Extent);
                }

                var drawings = inlines
                            .Where(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.Graphic>() != null)
                            .Select(d => d.GetFirstChild<DocumentFormat.OpenXml.Drawing.Graphic>() )
                            .Where(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.GraphicData>() != null)
                            .Select(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.GraphicData>())
                            .Where(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.Pictures.Picture>() != null)
                            .Select(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.Pictures.Picture>())
                            .Where(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.Pictures.ShapeProperties>() != null)
                            .Select(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.Pictures.ShapeProperties>())
                            .Where(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.Transform2D>() != null)
                            .Select(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.Transform2D>())
                            .Where(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.Extents>() != null)
                            .Select(r => r.GetFirstChild<DocumentFormat.OpenXml.Drawing.Extents>());

                foreach (var extents in drawings)
                {
                    UpdateExtent(extents);
                }
            }

            // The paragraph is appended last, after any children parent already has; for a table
            // cell, that means after its existing paragraphs.
            parent.AppendChild(para);
        }

        /// <summary>
        /// Any value not listed falls back to left justification.
        /// </summary>
        private static Word.JustificationValues GetJustificationValue(GraphicHorizontalAlignment horizontalAlignment)
        {
            switch (horizontalAlignment)
            {
                case GraphicHorizontalAlignment.Left:
                    return Word.JustificationValues.Left;
                case GraphicHorizontalAlignment.Center:
                    return Word.JustificationValues.Center;
                case GraphicHorizontalAlignment.Right:
                    return Word.JustificationValues.Right;
                default:
                    return Word.JustificationValues.Left; // Default to left alignment
            }
        }

        /// <summary>
        /// Any value other than Top, Center and Bottom maps to Top.
        /// </summary>
        private static Word.TableVerticalAlignmentValues ToTableVerticalAlignment(ColumnVerticalAlignment verticalAlignment)
        {
            switch (verticalAlignment)
            {
                case ColumnVerticalAlignment.Top: return Word.TableVerticalAlignmentValues.Top;
                case ColumnVerticalAlignment.Center: return Word.TableVerticalAlignmentValues.Center;
                case ColumnVerticalAlignment.Bottom: return Word.TableVerticalAlignmentValues.Bottom;
                default: return Word.TableVerticalAlignmentValues.Top; // Default to Top
            }
        }

        /// <summary>
        /// Does nothing when the cell has no TableCellProperties, because it does not create them.
        /// None also leaves the cell unchanged.
        /// </summary>
        private static void SetTableCellVerticalAlignment(Word.TableCell cell, GraphicVerticalAlignment verticalAlignment)
        {
            if (cell?.TableCellProperties == null || verticalAlignment == GraphicVerticalAlignment.None)
                return;

            // The cast reuses the numeric value of the GraphicVerticalAlignment as a
            // ColumnVerticalAlignment, so it relies on both enums numbering Top, Center and Bottom
            // alike; a value with no matching case becomes Top.
            var align = ToTableVerticalAlignment((ColumnVerticalAlignment)verticalAlignment);
            // Removing first leaves exactly one vAlign, so repeated calls on the same cell replace
            // the alignment rather than stack it.
            cell.TableCellProperties.RemoveAllChildren<Word.TableCellVerticalAlignment>();
            cell.TableCellProperties.Append(new Word.TableCellVerticalAlignment { Val = align });
        }

        /// <summary>
        /// Returns display text for the storyboard in the current lesson whose SBID matches
        /// exactly, or an empty string when there is no lesson or no match.
        /// </summary>
        public static string GetLocationText(string sbid, LocationDisplayTypes locationDisplayType)
        {
            // find the storyboard based on the full sbid, using Linq
            var lesson = ConnectionInformation.Lesson;

            if (lesson != null)
            {
                // SingleOrDefault throws InvalidOperationException if two storyboards share the
                // SBID. The == comparison is ordinal and case-sensitive.
                var storyboard = lesson.Storyboards.SingleOrDefault(x => x.SBID == sbid);
                if (storyboard != null)
                {
                    switch (locationDisplayType)
                    {
                        // For example, Title Intro and Identifier A1 give "Intro (A1)".
                        case LocationDisplayTypes.Both:
                            return storyboard.Title + " (" + storyboard.Identifier + ")";
                        case LocationDisplayTypes.Identifier:
                            return storyboard.Identifier;
                        // Title and any unlisted display type both fall through to the title
                        // alone.
                        case LocationDisplayTypes.Title:
                        default:

                            return storyboard.Title;
                    }
                }
            }
            return string.Empty;
        }
    }
}
