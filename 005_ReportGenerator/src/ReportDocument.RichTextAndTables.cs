/*
 * Converts rich text (XAML and RTF) into WordprocessingML paragraphs, and builds two bordered Word
 * tables from a storyboard's XML. The text table comes from stringProp elements and has two
 * columns; the assets table comes from assetProp elements, has four columns and can be limited to
 * file extensions named in a %ASSETS_TABLE_...% token. A caller detects the tokens with
 * ContainsTextTableToken or GetAssetsTableTokenMatch, then calls AppendTextTable or
 * AppendAssetsTable. These collect rows through GetTextTableRows or GetAssetTableRows, shape them
 * with CreateTextTable or CreateAssetsTable, and build every cell through CreateTextTableCell.
 * When no storyboard is passed, ConnectionInformation.Storyboard is used instead, and the font
 * comes from ProjectVariables.ProjectData report settings. TryAppendRtfAsOpenXml returns false
 * whenever the RTF holds a table, has no visible text or fails to convert, so the caller can take
 * another route.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Markup;
using System.Xml;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Impression.Persistence;
using Path = System.IO.Path;
using Wordprocessing = DocumentFormat.OpenXml.Wordprocessing;

namespace ReportGenerator
{
    public partial class ReportDocument
    {
        // Convert XAML content to OpenXML elements
        private static IEnumerable<OpenXmlElement> ConvertXamlToOpenXml(string xamlContent)
        {
            // Because this method is an iterator, the parse and any exception it throws happen
            // when the caller first enumerates the result, not when the method is called. The cast
            // throws if the XAML root is not a Section.
            Section section = (Section)XamlReader.Parse(xamlContent);

            // Only top-level Paragraph blocks are converted; lists, tables and nested sections are
            // skipped without notice.
            foreach (Block block in section.Blocks)
            {
                if (block is Paragraph paragraph)
                {
                    var openXmlParagraph = new DocumentFormat.OpenXml.Wordprocessing.Paragraph();

                    // Only plain Run inlines keep their text here. Spans such as Bold or Italic,
                    // line breaks and hyperlinks are dropped, and no run formatting is carried
                    // over.
                    foreach (Inline inline in paragraph.Inlines)
                    {
                        if (inline is Run run)
                        {
                            // Unlike AppendTextWithBreaks, this sets no space-preserve mode on the
                            // Text element.
                            Wordprocessing.Run openXmlRun = new Wordprocessing.Run(
                                new Wordprocessing.Text(run.Text)
                            );
                            openXmlParagraph.Append(openXmlRun);
                        }
                    }

                    // A paragraph is yielded even when none of its inlines were Runs, giving an
                    // empty Word paragraph.
                    yield return openXmlParagraph;
                }
            }
        }

        /// <summary>
        /// Returns true only after at least one non-empty rich paragraph has been appended to
        /// destination. Any exception during conversion is caught and reported as false.
        /// </summary>
        private static bool TryAppendRtfAsOpenXml(
            string rtfText,
            ParagraphElement paragraphElement,
            OpenXmlElement destination
        )
        {
            try
            {
                // Tests for the RTF table-row control word before the costlier RTF-to-XAML
                // conversion, so RTF that contains a table is rejected early.
                if (rtfText.IndexOf("\\trowd", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    return false;
                }

                // The RTF is converted to XAML and parsed into a WPF Section, whose paragraph and
                // inline model is then walked.
                string xaml = StringExtensions.ConvertRtfToXaml(rtfText);
                Section section = (Section)XamlReader.Parse(xaml);

                // A second table check runs on the parsed result, but it looks only at the
                // Section's top-level blocks.
                if (section.Blocks.OfType<Table>().Any())
                {
                    return false;
                }

                // Keeps only Paragraph blocks with visible text. For example, RTF with a blank
                // line between two text lines gives two paragraphs here, not three.
                List<Paragraph> paragraphs = section
                    .Blocks.OfType<Paragraph>()
                    .Where(p => !IsRichTextParagraphEmpty(p))
                    .ToList();

                // Nothing visible to write, so the caller is told to fall back rather than get
                // empty output.
                if (paragraphs.Count == 0)
                {
                    return false;
                }

                for (int paragraphIndex = 0; paragraphIndex < paragraphs.Count; paragraphIndex++)
                {
                    Paragraph richParagraph = paragraphs[paragraphIndex];
                    // Each paragraph starts from properties built from the report's
                    // paragraphElement. The rich paragraph's own TextAlignment is then passed to
                    // ApplyParagraphAlignment.
                    Wordprocessing.Paragraph openXmlParagraph = new Wordprocessing.Paragraph(
                        CreateParagraphProperties(paragraphElement)
                    );
                    ApplyParagraphAlignment(openXmlParagraph, richParagraph.TextAlignment);

                    foreach (Inline inline in richParagraph.Inlines)
                    {
                        // Every top-level inline is handed to AppendInline with the three flags
                        // false and a null last argument.
                        AppendInline(openXmlParagraph, inline, false, false, false, null);
                    }

                    // Whitespace is trimmed only at the outer edges of the whole block. With three
                    // paragraphs, index 0 trims its start, index 2 trims its end and index 1 is
                    // left alone; a single paragraph trims both ends.
                    TrimParagraphBoundaryWhitespace(
                        openXmlParagraph,
                        trimStart: paragraphIndex == 0,
                        trimEnd: paragraphIndex == paragraphs.Count - 1
                    );

                    // Makes sure each appended paragraph holds at least one run, even when inline
                    // conversion or trimming left none.
                    if (!openXmlParagraph.Descendants<Wordprocessing.Run>().Any())
                    {
                        openXmlParagraph.AppendChild(
                            new Wordprocessing.Run(new Wordprocessing.Text(string.Empty))
                        );
                    }

                    // Paragraphs are appended in source order directly under destination, one at a
                    // time.
                    destination.AppendChild(openXmlParagraph);
                }

                return true;
            }
            catch
            {
                // Any failure in parsing or conversion is turned into false, the same signal as
                // the unsupported cases above.
                return false;
            }
        }

        /// <summary>
        /// Case-insensitive test, so "%text_table%" also matches; null or empty text gives false.
        /// </summary>
        private static bool ContainsTextTableToken(string text)
        {
            return !string.IsNullOrEmpty(text)
                && text.IndexOf("%TEXT_TABLE%", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// Null text is matched as empty, which gives an unsuccessful Match rather than an
        /// exception. For "%assets_table_png_jpg%" the extensions group is "png_jpg"; for
        /// "%ASSETS_TABLE%" the match succeeds but the group does not.
        /// </summary>
        private static Match GetAssetsTableTokenMatch(string text)
        {
            return Regex.Match(
                text ?? string.Empty,
                @"%ASSETS_TABLE(?:_(?<extensions>[A-Za-z0-9_]+))?%",
                RegexOptions.IgnoreCase
            );
        }

        /// <summary>
        /// Returns false, and appends nothing, when there is no storyboard even after the fallback,
        /// when destination is null, or when the storyboard yields no text rows.
        /// </summary>
        private static bool AppendTextTable(Storyboard storyboard, OpenXmlElement destination)
        {
            Storyboard effectiveStoryboard = storyboard ?? ConnectionInformation.Storyboard;
            if (effectiveStoryboard == null || destination == null)
            {
                return false;
            }

            List<Tuple<string, string>> rows = GetTextTableRows(effectiveStoryboard);
            if (rows.Count == 0)
            {
                return false;
            }

            // The whole table is built before it is attached, so destination changes only in this
            // single append.
            DocumentFormat.OpenXml.Wordprocessing.Table table = CreateTextTable(rows);
            destination.AppendChild(table);

            // In a table cell, Word may otherwise merge following content into the final cell paragraph.
            if (destination is DocumentFormat.OpenXml.Wordprocessing.TableCell)
            {
                // The trailing paragraph also makes the cell end with a paragraph after the nested
                // table, as WordprocessingML expects of a table cell.
                destination.AppendChild(CreateZeroSpacingParagraph());
            }

            return true;
        }

        /// <summary>
        /// Follows the same steps as AppendTextTable. extensionsGroup is the extensions group from
        /// GetAssetsTableTokenMatch and may be unsuccessful or null, in which case no filter
        /// applies.
        /// </summary>
        private static bool AppendAssetsTable(
            Storyboard storyboard,
            OpenXmlElement destination,
            Group extensionsGroup
        )
        {
            Storyboard effectiveStoryboard = storyboard ?? ConnectionInformation.Storyboard;
            if (effectiveStoryboard == null || destination == null)
            {
                return false;
            }

            // With a filter, rows is empty when no asset file has a listed extension, and nothing
            // is appended.
            List<GraphicTableRow> rows = GetAssetTableRows(effectiveStoryboard, extensionsGroup);
            if (rows.Count == 0)
            {
                return false;
            }

            Wordprocessing.Table table = CreateAssetsTable(rows);
            destination.AppendChild(table);

            // In a table cell, Word may otherwise merge following content into the final cell paragraph.
            if (destination is Wordprocessing.TableCell)
            {
                destination.AppendChild(CreateZeroSpacingParagraph());
            }

            return true;
        }

        /// <summary>
        /// Produces one (name, text) pair for each stringProp element with non-blank text, in
        /// document order. Duplicate names are kept, and a missing name attribute gives an empty
        /// string.
        /// </summary>
        private static List<Tuple<string, string>> GetTextTableRows(Storyboard storyboard)
        {
            List<Tuple<string, string>> rows = new List<Tuple<string, string>>();
            if (storyboard == null)
            {
                return rows;
            }

            // The storyboard is serialized to XML afresh on each call, and element names are
            // matched without regard to case.
            XmlDocument document = storyboard.ToXml();
            foreach (
                XmlElement stringProp in XmlHelper.FindDescendantsIgnoreCase(
                    document.DocumentElement,
                    "stringProp"
                )
            )
            {
                string propertyName = stringProp.GetAttribute("name");
                string text = stringProp.InnerText ?? string.Empty;

                // Only the raw text is checked for blankness. HTML whose plain-text form turns out
                // empty still produces a row.
                if (string.IsNullOrWhiteSpace(text))
                {
                    continue;
                }

                if (StringExtensions.IsHtmlText(text))
                {
                    // HTML is reduced to plain text first. Any entities left over are then
                    // decoded, so "&amp;amp;"-style escaped text ends up as literal characters.
                    text = HtmlUtilities.ConvertToPlainText(text);
                }

                // Decoding runs for every value, HTML or not. For example, "Tom &amp; Jerry"
                // becomes "Tom & Jerry", and a literal "&lt;" in plain text becomes "<".
                text = WebUtility.HtmlDecode(text);
                // The property name is stored as read, with no decoding or trimming.
                rows.Add(Tuple.Create(propertyName, text));
            }

            return rows;
        }

        /// <summary>
        /// Builds the full row list just to count it, so it costs the same as GetAssetTableRows and
        /// applies the same extension filter.
        /// </summary>
        private static int GetAssetTableRowCount(Storyboard storyboard, Group extensionsGroup)
        {
            return GetAssetTableRows(storyboard, extensionsGroup).Count;
        }

        private static List<GraphicTableRow> GetAssetTableRows(
            Storyboard storyboard,
            Group extensionsGroup
        )
        {
            List<GraphicTableRow> rows = new List<GraphicTableRow>();
            if (storyboard == null)
            {
                return rows;
            }

            // Extensions are passed as part of the ASSETS_TABLE token, e.g. %ASSETS_TABLE_png_jpg%.
            // When absent, all asset rows are included.
            HashSet<string> extensions = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            // The group value is split on underscores. For example, "png_jpg" gives {png, jpg},
            // and "_png" splits into "" and "png", where the empty part is skipped.
            if (extensionsGroup != null && extensionsGroup.Success)
            {
                string[] tokenExtensions = extensionsGroup.Value.Split('_');
                foreach (string extension in tokenExtensions)
                {
                    if (string.IsNullOrWhiteSpace(extension))
                    {
                        continue;
                    }

                    // A leading dot is removed so that "png" and ".png" match alike. The set
                    // compares without case, so "PNG" matches a file named "a.png".
                    extensions.Add(extension.TrimStart('.'));
                }
            }

            XmlDocument document = storyboard.ToXml();
            foreach (
                XmlElement assetProp in XmlHelper.FindDescendantsIgnoreCase(document.DocumentElement, "assetProp")
            )
            {
                // GetAttribute returns an empty string for a missing attribute. A missing name is
                // kept as empty, but a missing filename drops the asset.
                string filename = assetProp.GetAttribute("filename");
                string propertyName = assetProp.GetAttribute("name");

                if (string.IsNullOrWhiteSpace(filename))
                {
                    continue;
                }

                // Path.GetExtension takes only the last extension: "archive.tar.gz" gives "gz" and
                // "photo.JPG" gives "JPG". A file with no extension gives "", which never matches
                // a filter because blank parts are never added to the set.
                string extension = Path.GetExtension(filename).TrimStart('.');

                // An empty set means no filter, so every asset that has a filename becomes a row.
                if (extensions.Count > 0 && !extensions.Contains(extension))
                {
                    continue;
                }

                // The first matching child element supplies the description, and a missing element
                // becomes an empty string.
                XmlElement descriptionElement = XmlHelper.GetFirstChildByNameIgnoreCase(
                    assetProp,
                    "description"
                );
                // The Notes column is filled from the asset's source child element.
                XmlElement sourceElement = XmlHelper.GetFirstChildByNameIgnoreCase(
                    assetProp,
                    "source"
                );

                string description = descriptionElement?.InnerText ?? string.Empty;
                string notes = sourceElement?.InnerText ?? string.Empty;

                // Description and notes are entity-decoded but, unlike text rows, not reduced from
                // HTML first.
                rows.Add(
                    new GraphicTableRow()
                    {
                        PropertyName = propertyName,
                        Filename = filename,
                        Description = WebUtility.HtmlDecode(description),
                        Notes = WebUtility.HtmlDecode(notes),
                    }
                );
            }

            return rows;
        }

        /// <summary>
        /// The table width of 5000 in percentage units is 100% of the available width, because
        /// WordprocessingML counts percentages in fiftieths of a percent. The fixed layout makes
        /// Word use the grid widths rather than fitting columns to their content.
        /// </summary>
        private static DocumentFormat.OpenXml.Wordprocessing.Table CreateAssetsTable(
            List<GraphicTableRow> rows
        )
        {
            DocumentFormat.OpenXml.Wordprocessing.Table table =
                new DocumentFormat.OpenXml.Wordprocessing.Table();

            DocumentFormat.OpenXml.Wordprocessing.TableProperties tableProperties =
                new DocumentFormat.OpenXml.Wordprocessing.TableProperties(
                    new DocumentFormat.OpenXml.Wordprocessing.TableWidth()
                    {
                        Width = "5000",
                        Type = DocumentFormat.OpenXml.Wordprocessing.TableWidthUnitValues.Pct,
                    },
                    new DocumentFormat.OpenXml.Wordprocessing.TableLayout()
                    {
                        Type = DocumentFormat
                            .OpenXml
                            .Wordprocessing
                            .TableLayoutValues
                            .Fixed,
                    },
                    new DocumentFormat.OpenXml.Wordprocessing.TableBorders(
                        new DocumentFormat.OpenXml.Wordprocessing.TopBorder()
                        {
                            Val = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .BorderValues
                                .Single,
                            Size = 4U,
                        },
                        new DocumentFormat.OpenXml.Wordprocessing.LeftBorder()
                        {
                            Val = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .BorderValues
                                .Single,
                            Size = 4U,
                        },
                        new DocumentFormat.OpenXml.Wordprocessing.BottomBorder()
                        {
                            Val = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .BorderValues
                                .Single,
                            Size = 4U,
                        },
                        new DocumentFormat.OpenXml.Wordprocessing.RightBorder()
                        {
                            Val = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .BorderValues
                                .Single,
                            Size = 4U,
                        },
                        new DocumentFormat.OpenXml.Wordprocessing.InsideHorizontalBorder()
                        {
                            Val = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .BorderValues
                                .Single,
                            Size = 4U,
                        },
                        new DocumentFormat.OpenXml.Wordprocessing.InsideVerticalBorder()
                        {
                            Val = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .BorderValues
                                .Single,
                            Size = 4U,
                        }
                    )
                );
            // Border Size 4 is in eighths of a point, so every table border is a half-point single
            // line.
            table.AppendChild(tableProperties);

            // Four 2500-twip columns add up to 10000 twips, about 6.9 inches, the same total as
            // the text table's grid.
            table.AppendChild(
                new DocumentFormat.OpenXml.Wordprocessing.TableGrid(
                    new DocumentFormat.OpenXml.Wordprocessing.GridColumn() { Width = "2500" },
                    new DocumentFormat.OpenXml.Wordprocessing.GridColumn() { Width = "2500" },
                    new DocumentFormat.OpenXml.Wordprocessing.GridColumn() { Width = "2500" },
                    new DocumentFormat.OpenXml.Wordprocessing.GridColumn() { Width = "2500" }
                )
            );

            // The header row comes first and goes through the same cell builder; isHeader only
            // makes its text bold.
            table.AppendChild(
                CreateAssetsTableRow(
                    "Property Name",
                    "Filename",
                    "Description",
                    "Notes",
                    isHeader: true
                )
            );

            // Data rows follow the order that GetAssetTableRows returned.
            foreach (GraphicTableRow row in rows)
            {
                table.AppendChild(
                    CreateAssetsTableRow(
                        row.PropertyName,
                        row.Filename,
                        row.Description,
                        row.Notes,
                        isHeader: false
                    )
                );
            }

            return table;
        }

        /// <summary>
        /// Every cell width matches its 2500-twip grid column, so the cell widths and the grid
        /// agree under the fixed layout.
        /// </summary>
        private static DocumentFormat.OpenXml.Wordprocessing.TableRow CreateAssetsTableRow(
            string propertyName,
            string filename,
            string description,
            string notes,
            bool isHeader
        )
        {
            DocumentFormat.OpenXml.Wordprocessing.TableRow tableRow =
                new DocumentFormat.OpenXml.Wordprocessing.TableRow();

            tableRow.AppendChild(
                CreateTextTableCell(propertyName, isHeader, width: "2500")
            );
            tableRow.AppendChild(CreateTextTableCell(filename, isHeader, width: "2500"));
            tableRow.AppendChild(
                CreateTextTableCell(description, isHeader, width: "2500")
            );
            tableRow.AppendChild(CreateTextTableCell(notes, isHeader, width: "2500"));

            return tableRow;
        }

        /// <summary>
        /// Uses the same full-width, fixed-layout, half-point-border properties as
        /// CreateAssetsTable, but with two columns.
        /// </summary>
        private static DocumentFormat.OpenXml.Wordprocessing.Table CreateTextTable(
            List<Tuple<string, string>> rows
        )
        {
            DocumentFormat.OpenXml.Wordprocessing.Table table =
                new DocumentFormat.OpenXml.Wordprocessing.Table();

            DocumentFormat.OpenXml.Wordprocessing.TableProperties tableProperties =
                new DocumentFormat.OpenXml.Wordprocessing.TableProperties(
                    new DocumentFormat.OpenXml.Wordprocessing.TableWidth()
                    {
                        Width = "5000",
                        Type = DocumentFormat.OpenXml.Wordprocessing.TableWidthUnitValues.Pct,
                    },
                    new DocumentFormat.OpenXml.Wordprocessing.TableLayout()
                    {
                        Type = DocumentFormat
                            .OpenXml
                            .Wordprocessing
                            .TableLayoutValues
                            .Fixed,
                    },
                    new DocumentFormat.OpenXml.Wordprocessing.TableBorders(
                        new DocumentFormat.OpenXml.Wordprocessing.TopBorder()
                        {
                            Val = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .BorderValues
                                .Single,
                            Size = 4U,
                        },
                        new DocumentFormat.OpenXml.Wordprocessing.LeftBorder()
                        {
                            Val = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .BorderValues
                                .Single,
                            Size = 4U,
                        },
                        new DocumentFormat.OpenXml.Wordprocessing.BottomBorder()
                        {
                            Val = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .BorderValues
                                .Single,
                            Size = 4U,
                        },
                        new DocumentFormat.OpenXml.Wordprocessing.RightBorder()
                        {
                            Val = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .BorderValues
                                .Single,
                            Size = 4U,
                        },
                        new DocumentFormat.OpenXml.Wordprocessing.InsideHorizontalBorder()
                        {
                            Val = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .BorderValues
                                .Single,
                            Size = 4U,
                        },
                        new DocumentFormat.OpenXml.Wordprocessing.InsideVerticalBorder()
                        {
                            Val = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .BorderValues
                                .Single,
                            Size = 4U,
                        }
                    )
                );
            table.AppendChild(tableProperties);

            // A 2500-twip name column plus a 7500-twip text column give 10000 twips, so this table
            // spans the same width as the assets table.
            table.AppendChild(
                new DocumentFormat.OpenXml.Wordprocessing.TableGrid(
                    new DocumentFormat.OpenXml.Wordprocessing.GridColumn() { Width = "2500" },
                    new DocumentFormat.OpenXml.Wordprocessing.GridColumn() { Width = "7500" }
                )
            );

            // The header row is always written, and the callers only build this table when at
            // least one data row exists.
            table.AppendChild(CreateTextTableRow("Property Name", "Text", isHeader: true));

            foreach (Tuple<string, string> row in rows)
            {
                // Item1 is the property name and Item2 the decoded text, in the order that
                // GetTextTableRows returned.
                table.AppendChild(CreateTextTableRow(row.Item1, row.Item2, isHeader: false));
            }

            return table;
        }

        /// <summary>
        /// The two widths here must match the grid columns set in CreateTextTable.
        /// </summary>
        private static DocumentFormat.OpenXml.Wordprocessing.TableRow CreateTextTableRow(
            string propertyName,
            string text,
            bool isHeader
        )
        {
            DocumentFormat.OpenXml.Wordprocessing.TableRow tableRow =
                new DocumentFormat.OpenXml.Wordprocessing.TableRow();

            tableRow.AppendChild(
                CreateTextTableCell(propertyName, isHeader, width: "2500")
            );
            tableRow.AppendChild(CreateTextTableCell(text, isHeader, width: "7500"));

            return tableRow;
        }

        /// <summary>
        /// Each cell gets a width in twips, 80-twip (4 pt) left and right margins, 40-twip (2 pt)
        /// top and bottom margins and half-point borders of its own. It holds one paragraph with a
        /// single run.
        /// </summary>
        private static DocumentFormat.OpenXml.Wordprocessing.TableCell CreateTextTableCell(
            string text,
            bool isHeader,
            string width
        )
        {
            DocumentFormat.OpenXml.Wordprocessing.TableCell tableCell =
                new DocumentFormat.OpenXml.Wordprocessing.TableCell(
                    new DocumentFormat.OpenXml.Wordprocessing.TableCellProperties(
                        new DocumentFormat.OpenXml.Wordprocessing.TableCellWidth()
                        {
                            Width = width,
                            Type = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .TableWidthUnitValues
                                .Dxa,
                        },
                        new DocumentFormat.OpenXml.Wordprocessing.TableCellMargin(
                            new DocumentFormat.OpenXml.Wordprocessing.LeftMargin()
                            {
                                Width = "80",
                                Type = DocumentFormat
                                    .OpenXml
                                    .Wordprocessing
                                    .TableWidthUnitValues
                                    .Dxa,
                            },
                            new DocumentFormat.OpenXml.Wordprocessing.RightMargin()
                            {
                                Width = "80",
                                Type = DocumentFormat
                                    .OpenXml
                                    .Wordprocessing
                                    .TableWidthUnitValues
                                    .Dxa,
                            },
                            new DocumentFormat.OpenXml.Wordprocessing.TopMargin()
                            {
                                Width = "40",
                                Type = DocumentFormat
                                    .OpenXml
                                    .Wordprocessing
                                    .TableWidthUnitValues
                                    .Dxa,
                            },
                            new DocumentFormat.OpenXml.Wordprocessing.BottomMargin()
                            {
                                Width = "40",
                                Type = DocumentFormat
                                    .OpenXml
                                    .Wordprocessing
                                    .TableWidthUnitValues
                                    .Dxa,
                            }
                        ),
                        new DocumentFormat.OpenXml.Wordprocessing.TableCellBorders(
                            new DocumentFormat.OpenXml.Wordprocessing.TopBorder()
                            {
                                Val = DocumentFormat
                                    .OpenXml
                                    .Wordprocessing
                                    .BorderValues
                                    .Single,
                                Size = 4U,
                            },
                            new DocumentFormat.OpenXml.Wordprocessing.LeftBorder()
                            {
                                Val = DocumentFormat
                                    .OpenXml
                                    .Wordprocessing
                                    .BorderValues
                                    .Single,
                                Size = 4U,
                            },
                            new DocumentFormat.OpenXml.Wordprocessing.BottomBorder()
                            {
                                Val = DocumentFormat
                                    .OpenXml
                                    .Wordprocessing
                                    .BorderValues
                                    .Single,
                                Size = 4U,
                            },
                            new DocumentFormat.OpenXml.Wordprocessing.RightBorder()
                            {
                                Val = DocumentFormat
                                    .OpenXml
                                    .Wordprocessing
                                    .BorderValues
                                    .Single,
                                Size = 4U,
                            }
                        )
                    )
                );

            DocumentFormat.OpenXml.Wordprocessing.Paragraph paragraph =
                new DocumentFormat.OpenXml.Wordprocessing.Paragraph(
                    new DocumentFormat.OpenXml.Wordprocessing.ParagraphProperties(
                        new DocumentFormat.OpenXml.Wordprocessing.SpacingBetweenLines()
                        {
                            Before = "0",
                            After = "0",
                            Line = "240",
                            LineRule = DocumentFormat
                                .OpenXml
                                .Wordprocessing
                                .LineSpacingRuleValues
                                .Auto,
                        }
                    )
                );

            DocumentFormat.OpenXml.Wordprocessing.Run run =
                new DocumentFormat.OpenXml.Wordprocessing.Run();

            // The run properties are appended before any text because the schema requires them to
            // be the first child of a run.
            DocumentFormat.OpenXml.Wordprocessing.RunProperties runProperties =
                CreateReportDefaultRunProperties(isHeader);
            run.AppendChild(runProperties);

            // Multi-line values stay in this one run, with breaks between the lines.
            AppendTextWithBreaks(run, text);
            paragraph.AppendChild(run);

            tableCell.AppendChild(paragraph);
            return tableCell;
        }

        /// <summary>
        /// Reads the report's default font settings, using Arial when the family is missing or
        /// blank and 12 pt when the size is missing or not positive.
        /// </summary>
        private static DocumentFormat.OpenXml.Wordprocessing.RunProperties CreateReportDefaultRunProperties(
            bool isHeader
        )
        {
            string fontFamily =
                ProjectVariables.ProjectData?.ReportSettings?.DefaultFont?.Family?.Source;
            if (string.IsNullOrWhiteSpace(fontFamily))
            {
                fontFamily = "Arial";
            }

            // A missing size and a zero or negative size both end up as 12.
            double fontSize =
                ProjectVariables.ProjectData?.ReportSettings?.DefaultFont?.Size ?? 12;
            if (fontSize <= 0)
            {
                fontSize = 12;
            }

            // The same family is set for all four script slots, so the font applies whatever
            // characters the text contains.
            DocumentFormat.OpenXml.Wordprocessing.RunProperties runProperties =
                new DocumentFormat.OpenXml.Wordprocessing.RunProperties(
                    new DocumentFormat.OpenXml.Wordprocessing.RunFonts()
                    {
                        Ascii = fontFamily,
                        HighAnsi = fontFamily,
                        ComplexScript = fontFamily,
                        EastAsia = fontFamily,
                    },
                    new DocumentFormat.OpenXml.Wordprocessing.FontSize()
                    {
                        Val = ((int)Math.Round(fontSize * 2D)).ToString(),
                    },
                    new DocumentFormat.OpenXml.Wordprocessing.FontSizeComplexScript()
                    {
                        Val = ((int)Math.Round(fontSize * 2D)).ToString(),
                    }
                );

            // Header cells are bold in every case; data cells are bold only when the default font
            // weight is Bold.
            if (
                isHeader
                || ProjectVariables.ProjectData?.ReportSettings?.DefaultFont?.Weight
                    == FontWeights.Bold
            )
            {
                runProperties.Bold = new DocumentFormat.OpenXml.Wordprocessing.Bold();
            }

            // Italic comes only from the settings, and header rows get no italic of their own.
            if (
                ProjectVariables.ProjectData?.ReportSettings?.DefaultFont?.Style
                == FontStyles.Italic
            )
            {
                runProperties.Italic = new DocumentFormat.OpenXml.Wordprocessing.Italic();
            }

            return runProperties;
        }

        /// <summary>
        /// Writes text into the run, with a Break element between lines. Null text becomes one
        /// empty Text element, and a null run is ignored.
        /// </summary>
        private static void AppendTextWithBreaks(
            DocumentFormat.OpenXml.Wordprocessing.Run run,
            string text
        )
        {
            if (run == null)
            {
                return;
            }

            // CRLF pairs are replaced before lone CRs so that "\r\n" becomes one line break, not
            // two. For example, "a\r\nb\rc" becomes "a\nb\nc" and splits into three lines.
            string normalizedText = (text ?? string.Empty)
                .Replace("\r\n", "\n")
                .Replace('\r', '\n');
            // A trailing newline leaves an empty last entry, so "a\n" writes "a", a Break and an
            // empty Text, which keeps the final break.
            string[] textLines = normalizedText.Split('\n');

            for (int lineIndex = 0; lineIndex < textLines.Length; lineIndex++)
            {
                if (lineIndex > 0)
                {
                    run.AppendChild(new DocumentFormat.OpenXml.Wordprocessing.Break());
                }

                DocumentFormat.OpenXml.Wordprocessing.Text wordText =
                    new DocumentFormat.OpenXml.Wordprocessing.Text(textLines[lineIndex]);
                // Preserve stops Word from collapsing leading, trailing or repeated spaces in each
                // line.
                wordText.Space = DocumentFormat
                    .OpenXml
                    .SpaceProcessingModeValues
                    .Preserve;
                run.AppendChild(wordText);
            }
        }

        /// <summary>
        /// A null paragraph counts as empty. Otherwise the paragraph's whole text is read through a
        /// TextRange.
        /// </summary>
        private static bool IsRichTextParagraphEmpty(Paragraph paragraph)
        {
            if (paragraph == null)
            {
                return true;
            }

            string text = new TextRange(paragraph.ContentStart, paragraph.ContentEnd).Text ?? string.Empty;

            return string.IsNullOrEmpty(
                text.Replace('\u00A0', ' ').Replace("\u200B", string.Empty).Trim()
            );
        }
    }
}
