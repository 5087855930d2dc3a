/*
 * Converts a DocumentFormatCollection of layout elements into WordprocessingML and appends the
 * result to a given parent element or, when there is none, to the target element. Row elements
 * become single-row tables. Each cell is filled by calling the same method recursively, with the
 * cell as parent and a width budget in twips reduced by the column's share and the cell padding.
 * Paragraph elements get their property tokens replaced by storyboard values and are written as
 * plain runs, converted RTF, embedded RTF chunks, or generated asset and text tables. Graphics are
 * fed into image parts of the given package part, and page breaks become break paragraphs; every
 * call needs an active lesson, whose tokens drive detokenizing.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Impression.Database;
using Impression.Persistence;
using Newtonsoft.Json;
using TextBox = System.Windows.Controls.TextBox;

namespace ReportGenerator;

public partial class ReportDocument
{
	/// <summary>
	/// Output goes to parent when it is non-null, otherwise to oElement; recursive calls pass a
	/// TableCell as parent and hand oElement through unchanged. documentPart must be a HeaderPart,
	/// FooterPart or MainDocumentPart, because any other type fails the cast used for images and
	/// RTF chunks. availableWidth is in twips, and zero or the default -1 means the full
	/// ContentWidth.
	/// </summary>
	private static void ProcessFormatCollection(DocumentFormatCollection collection, OpenXmlPart documentPart, OpenXmlElement oElement, OpenXmlElement parent = null, Storyboard storyboard = null, int availableWidth = -1)
	{
		// This check sits outside the try, so the outermost call throws it unwrapped, while in
		// nested calls the caller's catch wraps it.
		if (ConnectionInformation.CoreInfo == null || ConnectionInformation.CoreInfo.ActiveLesson == null)
		{
			throw new Exception("No active lesson.");
		}

		var effectiveAvailableWidth = availableWidth > 0 ? availableWidth : ContentWidth;

		var oRun = new Run();
		var oPara = new Paragraph(oRun);

		try
		{
			// An empty collection still yields one empty paragraph, so a cell whose column has no
			// children still gets block content.
			if (collection.Count() == 0)
			{
				if (parent != null)
				{
					parent.Append(new Paragraph(""));
				}
				else
				{
					oElement.Append(new Paragraph(""));
				}
				return;
			}

			// One detokenizer serves the RTF paragraphs and graphic file paths of this collection;
			// each nested call builds its own.
			var detokenizer = new Detokenizer(ConnectionInformation.CoreInfo.ActiveLesson.Tokens, storyboard);

			foreach (var element in collection)
			{
				if (element is iDocumentContainer container)
				{
					if (container is RowElement rowElement)
					{
						// A hidden row adds nothing at all, not even its spacing paragraphs or the
						// separator paragraph between tables.
						if (ShouldHideRowElement(rowElement, storyboard))
						{
							continue;
						}

						var oTable = new Table();

						var oTableProperties = new TableProperties();
						// The separator is an inside vertical border, so it is drawn only between
						// cells and not on the table's outer edges.
						if (rowElement.UseSeparator && rowElement.SeparatorThickness > 0)
						{
							var borders = new TableBorders()
							{
								InsideVerticalBorder = new InsideVerticalBorder()
								{
									Val = BorderValues.Single,
									Size = GetBorderSize(rowElement.SeparatorThickness),
									Color = ToOpenXmlColor(rowElement.SeparatorColor.ToString(), "000000")
								}
							};
							oTableProperties.Append(borders);
						}

						// Table width is in fiftieths of a percent, so 5000 is full width; only
						// top-level rows shrink for margins. E.g. with 9000 twips available and
						// 900 on each side, 7200 remain and rowWidth is 5000 * 7200 / 9000 = 4000,
						// or 80 percent, with the floor of 1 keeping oversized margins from giving
						// a zero or negative width.
						var rowWidth = 5000;
						if (parent == null && (rowElement.MarginLeft > 0 || rowElement.MarginRight > 0))
						{
							var totalMarginTwips = rowElement.MarginLeft + rowElement.MarginRight;
							var fiftiethPercentWidthTwips = Math.Max(1, effectiveAvailableWidth - totalMarginTwips);
							rowWidth = Math.Max(1, 5000 * fiftiethPercentWidthTwips / effectiveAvailableWidth);
						}

						// Converts the row share back to twips, here 9000 * 4000 / 5000 = 7200;
						// this is the budget the cells split among their children.
						var indentationWidthTwips = Math.Max(1, effectiveAvailableWidth * rowWidth / 5000);
						var oTableWidth = new TableWidth()
						{
							Width = $"{rowWidth}",
							Type = TableWidthUnitValues.Pct,
						};
						oTableProperties.Append(oTableWidth);


						// The indent is MarginLeft in twips (Dxa), shifting the narrowed table
						// right by exactly the left margin.
						if (rowElement.MarginLeft > 0)
						{
							oTableProperties.Append(new TableIndentation()
							{
								Width = rowElement.MarginLeft,
								Type = TableWidthUnitValues.Dxa
							});
						}

						// Autofit lets Word size columns by their content; Fixed keeps the grid
						// and cell widths written below.
						oTableProperties.Append(new TableLayout
						{
							Type = rowElement.FitColumnsToContent
								? TableLayoutValues.Autofit
								: TableLayoutValues.Fixed
						});

						oTable.AppendChild(oTableProperties);

						var oRow = new TableRow();

						// Totals are taken both before and after collapsed columns are dropped,
						// and GetScaledColumnWidth receives both to compute each visible column's
						// width.
						var columnsForRender = GetColumnsForRender(rowElement);
						var resolvedColumnWidths = ResolveColumnWidths(columnsForRender);
						var totalResolvedColumnWidth = GetTotalColumnWidth(columnsForRender, resolvedColumnWidths);

						columnsForRender = columnsForRender
							.Where(c => !(c is ColumnElement column && ShouldCollapseColumn(column, storyboard)))
							.ToList();

						var visibleTotalColumnWidth = GetTotalColumnWidth(columnsForRender, resolvedColumnWidths);
						// When the visible columns have no total width, the row emits nothing: no
						// table, spacing or separator paragraphs.
						if (visibleTotalColumnWidth > 0)
						{
							var oGridCol = new TableGrid();
							var renderedColumnWidthTotal = 0;

							foreach (var column in columnsForRender)
							{
								if (column is ColumnElement columnElement)
								{
									// Grid widths use the row's 5000-based scale, treating
									// columnWidth as a share out of 100, so a width of 30 becomes
									// 1500.
									var columnWidth = GetScaledColumnWidth(columnElement, resolvedColumnWidths, totalResolvedColumnWidth, visibleTotalColumnWidth);
									renderedColumnWidthTotal += columnWidth;
									oGridCol.AppendChild(new GridColumn()
									{
										Width = $"{5000 * columnWidth / 100}",
									});
								}
							}

							// The floor of 1 guards the division in the child width calculation
							// when every scaled width is zero.
							renderedColumnWidthTotal = Math.Max(1, renderedColumnWidthTotal);

							oTable.AppendChild(oGridCol);

							foreach (var column in columnsForRender)
							{
								if (column is ColumnElement columnElement)
								{
									var oCell = new TableCell();
									var columnWidth = GetScaledColumnWidth(columnElement, resolvedColumnWidths, totalResolvedColumnWidth, visibleTotalColumnWidth);
									// A column goes automatic only when the row fits to content
									// and the column has no positive Width of its own.
									var useAutoWidth = rowElement.FitColumnsToContent &&
										!(columnElement.Width > 0);
									var columnCellWidth = !useAutoWidth
										? new TableCellWidth()
										{
											Width = $"{5000 * columnWidth / 100}",
										}
										: new TableCellWidth()
										{
											Width = "0",
											Type = TableWidthUnitValues.Auto,
										};

									int leftBorderThickness = columnElement.ShowBorders ? GetBorderThickness(columnElement.BorderLeft) : 0;
									int topBorderThickness = columnElement.ShowBorders ? GetBorderThickness(columnElement.BorderTop) : 0;
									int rightBorderThickness = columnElement.ShowBorders ? GetBorderThickness(columnElement.BorderRight) : 0;
									int bottomBorderThickness = columnElement.ShowBorders ? GetBorderThickness(columnElement.BorderBottom) : 0;
									// Left and right padding fall back to DefaultCellPadding when
									// unset and top and bottom fall back to zero. Each inset is at
									// least its border thickness, so content clears a thick
									// border, and Start and End mirror Left and Right.
									int effectiveLeftMargin = columnElement.MarginLeft > 0 ? columnElement.MarginLeft : DefaultCellPadding;
									int effectiveRightMargin = columnElement.MarginRight > 0 ? columnElement.MarginRight : DefaultCellPadding;
									int effectiveLeftInset = Math.Max(effectiveLeftMargin, leftBorderThickness);
									int effectiveTopInset = Math.Max(columnElement.MarginTop, topBorderThickness);
									int effectiveRightInset = Math.Max(effectiveRightMargin, rightBorderThickness);
									int effectiveBottomInset = Math.Max(columnElement.MarginBottom, bottomBorderThickness);

									var tableCellMargin = new TableCellMargin
									{
										LeftMargin = new LeftMargin { Width = $"{effectiveLeftInset}", Type = TableWidthUnitValues.Dxa },
										TopMargin = new TopMargin { Width = $"{effectiveTopInset}", Type = TableWidthUnitValues.Dxa },
										RightMargin = new RightMargin { Width = $"{effectiveRightInset}", Type = TableWidthUnitValues.Dxa },
										BottomMargin = new BottomMargin { Width = $"{effectiveBottomInset}", Type = TableWidthUnitValues.Dxa },
										StartMargin = new StartMargin { Width = $"{effectiveLeftInset}", Type = TableWidthUnitValues.Dxa },
										EndMargin = new EndMargin { Width = $"{effectiveRightInset}", Type = TableWidthUnitValues.Dxa },
									};
									var oCellProperties = new TableCellProperties(
											columnCellWidth);

									if (columnElement.ShowBorders)
									{
										// All four sides are always written; a side with zero
										// thickness gets BorderValues.None, and colors fall back
										// to 000000.
										var borders = new TableCellBorders();

										var topBorder = new TopBorder();
										topBorder.Val = new EnumValue<BorderValues>(columnElement.BorderTop > 0 ? BorderValues.Single : BorderValues.None);
										topBorder.Size = GetBorderSize(columnElement.BorderTop);
										topBorder.Color = ToOpenXmlColor(columnElement.BorderColor, "000000");
										borders.AppendChild(topBorder);

										var bottomBorder = new BottomBorder();
										bottomBorder.Val = new EnumValue<BorderValues>(columnElement.BorderBottom > 0 ? BorderValues.Single : BorderValues.None);
										bottomBorder.Size = GetBorderSize(columnElement.BorderBottom);
										bottomBorder.Color = ToOpenXmlColor(columnElement.BorderColor, "000000");
										borders.AppendChild(bottomBorder);

										var rightBorder = new RightBorder();
										rightBorder.Val = new EnumValue<BorderValues>(columnElement.BorderRight > 0 ? BorderValues.Single : BorderValues.None);
										rightBorder.Size = GetBorderSize(columnElement.BorderRight);
										rightBorder.Color = ToOpenXmlColor(columnElement.BorderColor, "000000");
										borders.AppendChild(rightBorder);

										var leftBorder = new LeftBorder();
										leftBorder.Val = new EnumValue<BorderValues>(columnElement.BorderLeft > 0 ? BorderValues.Single : BorderValues.None);
										leftBorder.Size = GetBorderSize(columnElement.BorderLeft);
										leftBorder.Color = ToOpenXmlColor(columnElement.BorderColor, "000000");
										borders.AppendChild(leftBorder);

										oCellProperties.Append(borders);
									}

									// Every cell gets a clear-pattern shading fill, with FFFFFF as
									// the fallback passed to ToOpenXmlColor.
									var color = new Shading()
									{
										Color = "auto",
										Fill = ToOpenXmlColor(columnElement.BackgroundColor, "FFFFFF"),
										Val = ShadingPatternValues.Clear
									};
									oCellProperties.Append(color);
									oCellProperties.Append(tableCellMargin);

									// Top is Word's default vertical alignment, so the element is
									// written only for other values.
									if (columnElement.VerticalAlignment != ColumnVerticalAlignment.Top)
									{
										oCellProperties.Append(new TableCellVerticalAlignment
										{
											Val = ToTableVerticalAlignment(columnElement.VerticalAlignment)
										});
									}

									oCell.TableCellProperties = oCellProperties;

									// Child width budget: an automatic column gets the whole row
									// width less this cell's horizontal margins, a fixed one its
									// proportional slice. E.g. 7200 twips, columnWidth 50 of a
									// rendered total of 100 and 216 twips of margins give 7200 *
									// 50 / 100 - 216 = 3384.
									var footerWidthTwips = useAutoWidth
										? Math.Max(1, indentationWidthTwips - GetHorizontalCellMargin(oCell))
										: Math.Max(1, indentationWidthTwips * columnWidth / renderedColumnWidthTotal - GetHorizontalCellMargin(oCell));
									ProcessFormatCollection(columnElement.Children, documentPart, oElement, oCell, storyboard, footerWidthTwips);

									// A table cell must hold at least one block-level element for
									// the document to be valid, so an empty paragraph is added
									// when the children produced none.
									if (!oCell.ChildElements.Any(e => e is Paragraph || e is Table))
									{
										oCell.AppendChild(new Paragraph(new Run(new Text(""))));
									}

									if (!useAutoWidth)
									{
										// This needs to be AFTER the ProcessFormatCollection because
										// if the column has any photos, the size will be factored in
										oCell.TableCellProperties.TableCellWidth.Width = $"{5000 * columnWidth / 100}";
									}

									oRow.Append(oCell);
								}
							}

							oTable.AppendChild(oRow);
							if (rowElement.KeepOnOnePage)
							{
								SetRowCantSplit(oRow);
							}

							// Nested rows go straight into the parent with optional spacing
							// paragraphs; MergePrevious and the separation between tables apply
							// only at top level.
							if (parent != null)
							{
								if (rowElement.MarginTop > 0)
								{
									parent.AppendChild(CreateSpacingParagraph(rowElement.MarginTop));
								}

								parent.AppendChild(oTable);

								if (rowElement.MarginBottom > 0)
								{
									parent.AppendChild(CreateSpacingParagraph(rowElement.MarginBottom));
								}

								// Word expects a cell's content to end with a paragraph, so a
								// table nested in a cell is followed by a zero-spacing one.
								if (parent is TableCell)
								{
									parent.AppendChild(CreateZeroSpacingParagraph());
								}

							}
							else
							{
								// Word joins tables that follow each other directly. When the last
								// element already appended is a table, a tiny paragraph goes
								// between them: zero line spacing and a run of font size 2
								// half-points holding an underscore.
								if (!rowElement.MergePrevious)
								{
									var elements = oElement.ChildElements;
									if (elements.Count > 0)
									{
										elements = oElement.ChildElements;
										if (elements[oElement.ChildElements.Count - 1] is Table)
										{
											var space = new SpacingBetweenLines()
											{
												Line = "0",
												LineRule = LineSpacingRuleValues.Auto,
												Before = "0",
												After = "0",
											};
											var oSize = new FontSize()
											{
												Val = "2",
											};
											var para = new ParagraphProperties();
											var fuzz = new Run();
											var rprop = new RunProperties();
											rprop.AppendChild(oSize);
											fuzz.AppendChild(rprop);
											fuzz.AppendChild(new Text("_"));

											para.Append(space);
											var oPara2 = new Paragraph(para, fuzz);
											oElement.Append(oPara2);
										}
									}
								}
								else
								{
									// MergePrevious instead keeps the preceding table with this
									// one and stops this row from splitting, and no separator
									// paragraph is inserted.
									KeepPreviousTableWithNext(oElement);
									SetRowCantSplit(oRow);
								}

								if (rowElement.MarginTop > 0)
								{
									var spacingParagraph = CreateSpacingParagraph(rowElement.MarginTop);
									// The top spacing paragraph must also keep with next, or a
									// page break could fall between it and the merged table.
									if (rowElement.MergePrevious)
									{
										spacingParagraph.ParagraphProperties.KeepNext = new KeepNext();
									}

									oElement.Append(spacingParagraph);
								}

								oElement.Append(oTable);

								if (rowElement.MarginBottom > 0)
								{
									oElement.Append(CreateSpacingParagraph(rowElement.MarginBottom));
								}
							}

						}
					}
				}
				else
				{
					if (element is ParagraphElement paragraphElement)
					{
						// widthString is set only inside a TableCell, from the width string
						// written above: a 5000-scale value, or "0" for an automatic cell.
						var sParaText = string.Empty;
						var widthString = "";
						if (!string.IsNullOrWhiteSpace(paragraphElement.Text))
						{
							sParaText = paragraphElement.Text;

							if (parent != null)
							{
								if (parent is TableCell columnElement)
								{
									widthString = columnElement.TableCellProperties.TableCellWidth.Width;
								}
							}

							var hideParagraph = false;

							// Tokens are replaced in turn. Non-empty values go through
							// ReplaceIgnoreCase with a width limit: 600 at top level, or in a cell
							// its width * 2 * 0.85 / DocumentSizePerPixel, so a width of 2500
							// gives 4250 / DocumentSizePerPixel. Trailing line breaks are trimmed
							// after each replacement.
							foreach (var pData in paragraphElement.ParagraphDataCollection)
							{
								var propValue = GetTextPropertyValue(pData, storyboard);
								if (!string.IsNullOrWhiteSpace(propValue))
								{
									sParaText = sParaText.ReplaceIgnoreCase(pData.Token, propValue, true, parent == null ? 600 : (int.Parse(widthString) * 2 * 0.85) / DocumentSizePerPixel);
									sParaText = sParaText.TrimEnd('\r', '\n');
								}
								else
								{
									// An empty value blanks its token to a single space and marks
									// the paragraph, so with HideWhenAnyPropertyEmpty one empty
									// property drops the whole paragraph.
									hideParagraph = true;
									sParaText = sParaText.Replace(pData.Token, " ", StringComparison.CurrentCultureIgnoreCase);
								}
							}

							if (!(paragraphElement.HideWhenAnyPropertyEmpty && hideParagraph) && !string.IsNullOrEmpty(sParaText))
							{
								// When AppendAssetsTable succeeds the generated table replaces the
								// paragraph; when it returns false the text, token included,
								// continues to the normal output below.
								var assetsTableMatch = GetAssetsTableTokenMatch(sParaText);
								if (assetsTableMatch.Success)
								{
									if (AppendAssetsTable(storyboard, parent ?? oElement, assetsTableMatch.Groups["extensions"]))
									{
										continue;
									}
								}

								// Same fallthrough: only a successful AppendTextTable skips the
								// normal output.
								if (ContainsTextTableToken(sParaText))
								{
									if (AppendTextTable(storyboard, parent ?? oElement))
									{
										continue;
									}
								}

								try
								{
									if (sParaText.IsRtfText())
									{
										// Blank lines become double paragraph breaks, remaining
										// CRLFs not after "\par}" become spaces, and \'B7 escapes
										// become \'95 in any case. Detokenizing runs only
										// afterwards, so inserted values are not rewritten by
										// these steps.
										sParaText = sParaText.Replace("\r\n\r\n", "\\par\\par ");
										sParaText = Regex.Replace(sParaText, @"(?<!\\par\})\r\n", " ");
										sParaText = Regex.Replace(sParaText, @"\\'B7", @"\'95", RegexOptions.IgnoreCase);
										sParaText = detokenizer.DetokenizeString(sParaText);

										if (paragraphElement.UseCustomSpacing)
										{
											sParaText = ApplyParagraphSpacingToRtf(sParaText, paragraphElement);
										}

										// Direct conversion to OpenXML is tried first; the RTF is
										// embedded as an altChunk only when that fails.
										if (TryAppendRtfAsOpenXml(sParaText, paragraphElement, parent ?? oElement))
										{
											continue;
										}

										// The RTF bytes go into an import part of the same header,
										// footer or main part, and the AltChunk refers to it by
										// relationship id so Word converts it on opening. The id
										// is "id" plus a base64 GUID with '/', '+' and '='
										// stripped, leaving only letters and digits and a fresh id
										// for each chunk.
										using (var ms = new MemoryStream(Encoding.UTF8.GetBytes(sParaText)))
										{
											var altChunkId = "id" + Regex.Replace(Convert.ToBase64String(Guid.NewGuid().ToByteArray()), "[/+=]", "");

											AlternativeFormatImportPart chunk;
											if (documentPart is HeaderPart)
											{
												chunk = ((HeaderPart)documentPart).AddAlternativeFormatImportPart(
													AlternativeFormatImportPartType.Rtf, altChunkId);
											}
											else if (documentPart is FooterPart)
											{
												chunk = ((FooterPart)documentPart).AddAlternativeFormatImportPart(
													AlternativeFormatImportPartType.Rtf, altChunkId);
											}
											else
											{
												chunk = ((MainDocumentPart)documentPart).AddAlternativeFormatImportPart(
													AlternativeFormatImportPartType.Rtf, altChunkId);
											}
											chunk.FeedData(ms);

											var altChunk = new AltChunk
											{
												Id = altChunkId
											};
											if (parent != null)
											{
												parent.AppendChild(altChunk);
											}
											else
											{
												oElement.Append(altChunk);
											}
										}
									}
									else
									{
										var propertiesRun = CreateParagraphProperties(paragraphElement);
										var oText = new Paragraph(propertiesRun);
										oText.Append(new Run(new Text(sParaText)));
										if (parent != null)
										{
											parent.AppendChild(oText);
										}
										else
										{
											oElement.Append(oText);
										}
									}
								}
								catch (Exception ex)
								{
									// Failures are wrapped here, again by the outer catch and
									// again at every recursion level, so messages carry nested
									// "ProcessFormatCollection:" prefixes.
									throw new Exception($"ProcessFormatCollection: {ex.ToString()}");
								}
							}
						}
						else
						{
							// Whitespace-only text still yields an empty paragraph, while text
							// emptied by substitution yields nothing.
							var oText = new Paragraph(new ParagraphProperties());
							oText.Append(new Run(new Text("")));
							if (parent != null)
							{
								parent.AppendChild(oText);
							}
							else
							{
								oElement.Append(oText);
							}
						}
					}
					else if (element is GraphicElement graphicElement)
					{
						// The asset value is read before the hide check because it also picks the
						// image location and type below.
						var assetFile = GetAssetPropertyValue(graphicElement.CurrentGraphicData, storyboard);
						if (graphicElement.HideWhenPropertyEmpty && GraphicHasEmptyPropertyValue(graphicElement, storyboard))
						{
							continue;
						}

						string location;
						// File sources use the detokenized FileUri and Canvas sources render the
						// storyboard at CanvasScale. Other sources prefer the asset under
						// _mediaPath and fall back to the detokenized FileUri.
						switch (graphicElement.GraphicSource)
						{
							case GraphicSourceTypes.File:
								location = detokenizer.DetokenizeString(graphicElement.FileUri);
								break;
							case GraphicSourceTypes.Canvas:
								location = GetCanvasImageFile(storyboard, graphicElement.CurrentGraphicData.CanvasScale);
								break;
							default:
								location = string.IsNullOrWhiteSpace(assetFile) ? detokenizer.DetokenizeString(graphicElement.FileUri) : Path.Combine(_mediaPath, assetFile);
								break;
						}
						// An empty or nonexistent location skips the graphic without any output or
						// error.
						if (!string.IsNullOrEmpty(location) && File.Exists(location))
						{
							// For File sources with an asset value the type comes from the asset
							// name while the bytes come from location. Extensions match
							// case-insensitively, and any other extension is treated as JPEG.
							var passetFile = graphicElement.GraphicSource == GraphicSourceTypes.File && !string.IsNullOrWhiteSpace(assetFile) ? assetFile : location;
							PartTypeInfo partTypeInfo = ImagePartType.Jpeg;
							if (passetFile.EndsWith(".jpg", StringComparison.CurrentCultureIgnoreCase) || passetFile.EndsWith(".jpeg", StringComparison.CurrentCultureIgnoreCase))
							{
								partTypeInfo = ImagePartType.Jpeg;
							}
							else if (passetFile.EndsWith(".png", StringComparison.CurrentCultureIgnoreCase))
							{
								partTypeInfo = ImagePartType.Png;
							}
							else if (passetFile.EndsWith(".svg", StringComparison.CurrentCultureIgnoreCase))
							{
								partTypeInfo = ImagePartType.Svg;
							}
							else if (passetFile.EndsWith(".bmp", StringComparison.CurrentCultureIgnoreCase))
							{
								partTypeInfo = ImagePartType.Bmp;
							}
							else if (passetFile.EndsWith(".gif", StringComparison.CurrentCultureIgnoreCase))
							{
								partTypeInfo = ImagePartType.Gif;
							}

							ImagePart imagePart;
							if (documentPart is HeaderPart)
							{
								imagePart = ((HeaderPart)documentPart).AddImagePart(partTypeInfo);
							}
							else if (documentPart is FooterPart)
							{
								imagePart = ((FooterPart)documentPart).AddImagePart(partTypeInfo);
							}
							else
							{
								imagePart = ((MainDocumentPart)documentPart).AddImagePart(partTypeInfo);
							}
							var width = 0.0;
							var height = 0.0;
							var useCustomDimensions = false;
							// The bytes are copied into the image part and then decoded from the
							// part's stream to read the pixel size. OnLoad reads the whole image
							// during EndInit, and Freeze makes the bitmap read-only.
							using (var fileStream = new FileStream(location, FileMode.Open, FileAccess.Read))
							{
								imagePart.FeedData(fileStream);
								var decoder = new BitmapImage();
								decoder.BeginInit();
								decoder.StreamSource = imagePart.GetStream();
								decoder.CacheOption = BitmapCacheOption.OnLoad;
								decoder.EndInit();

								decoder.Freeze();

								width = decoder.PixelWidth;
								height = decoder.PixelHeight;

								// Custom dimensions apply only when decoding gave a positive size;
								// ApplyCustomDimensions may rewrite width and height and reports
								// through useCustomDimensions whether they were used.
								if (graphicElement.CurrentGraphicData.UseCustomDimensions && width > 0 && height > 0)
								{
									ApplyCustomDimensions(graphicElement.CurrentGraphicData, ref width, ref height, out useCustomDimensions);
								}
							}

							// Pixel sizes become EMUs, the unit DrawingML extents use, rounded in
							// decimal to whole numbers.
							width = (int)Math.Round((decimal)width * (decimal)EmuPerPixel);
							height = (int)Math.Round((decimal)height * (decimal)EmuPerPixel);

							// The relationship id must come from the part that owns the image
							// part, hence the same three-way branch; alignment and margins pass
							// through unchanged.
							if (documentPart is HeaderPart)
							{
								AddImageToContainer(
									parent ?? oElement,
									((HeaderPart)documentPart).GetIdOfPart(imagePart),
									height,
									width,
									availableWidth: effectiveAvailableWidth,
									useCustomDimensions,
									graphicElement.CurrentGraphicData.HorizontalAlignment,
									graphicElement.CurrentGraphicData.VerticalAlignment,
									graphicElement.CurrentGraphicData.MarginLeft,
									graphicElement.CurrentGraphicData.MarginTop,
									graphicElement.CurrentGraphicData.MarginRight,
									graphicElement.CurrentGraphicData.MarginBottom);
							}
							else if (documentPart is FooterPart)
							{
								AddImageToContainer(
									parent ?? oElement,
									((FooterPart)documentPart).GetIdOfPart(imagePart),
									height,
									width,
									availableWidth: effectiveAvailableWidth,
									useCustomDimensions,
									graphicElement.CurrentGraphicData.HorizontalAlignment,
									graphicElement.CurrentGraphicData.VerticalAlignment,
									graphicElement.CurrentGraphicData.MarginLeft,
									graphicElement.CurrentGraphicData.MarginTop,
									graphicElement.CurrentGraphicData.MarginRight,
									graphicElement.CurrentGraphicData.MarginBottom);
							}
							else
							{
								AddImageToContainer(
									parent ?? oElement,
									((MainDocumentPart)documentPart).GetIdOfPart(imagePart),
									height,
									width,
									availableWidth: effectiveAvailableWidth,
									useCustomDimensions,
									graphicElement.CurrentGraphicData.HorizontalAlignment,
									graphicElement.CurrentGraphicData.VerticalAlignment,
									graphicElement.CurrentGraphicData.MarginLeft,
									graphicElement.CurrentGraphicData.MarginTop,
									graphicElement.CurrentGraphicData.MarginRight,
									graphicElement.CurrentGraphicData.MarginBottom);
							}
						}
					}
					else if (element is PageBreakElement)
					{
						// A page break is a paragraph of its own, appended to parent or oElement
						// like any other content.
						var br = new Paragraph(
								new Run(new Break()
								{
									Type = BreakValues.Page
								}));
						if (parent != null)
						{
							parent.AppendChild(br);
						}
						else
						{
							oElement.Append(br);
						}
					}
				}
			}
		}
		catch (Exception ex)
		{
			throw new Exception($"ProcessFormatCollection: {ex.ToString()}");
		}
	}
}
