/*
 * Builds a Word report for the current lesson by filling a WordprocessingDocument from project
 * templates. ProcessLesson resets the shared static state (source document, main part, body, media
 * path and drawing id counter). It then sets page size and margins, optionally builds header and
 * footer parts, and walks the default map's storyboards, sending each through
 * ProcessFormatCollection with the "all" template and with its type-specific template. Header and
 * footer building attach references to the body's section properties. After the content is
 * written, optional spell-check marking stamps a proofing language on styles and runs, and the
 * section properties are moved last.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Shapes;
using Impression.Persistence;
using A = DocumentFormat.OpenXml.Drawing;
using DW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using Grid = Impression.Persistence.Grid;
using List = Impression.Persistence.List;
using PIC = DocumentFormat.OpenXml.Drawing.Pictures;
using Size = Impression.Persistence.Size;
using WpDrawing = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using OpenXmlDrawing = DocumentFormat.OpenXml.Drawing;

namespace ReportGenerator
{
    public partial class ReportDocument
    {

        #region  Lesson

      
        /// <summary>
        /// Must be called before anything else here, since every other method reads the static
        /// _mainDocumentPart and _body it sets; any existing document content in the main part is
        /// discarded by assigning a new Document.
        /// </summary>
        public static void ProcessLesson(ProjectData project, WordprocessingDocument sourceDoc, string mediaPath)
        {
            // The drawing id counter is shared static state, so it is reset here so ids numbered
            // for this document start from 1 rather than continuing from an earlier run.
            _nextDrawingId = 1;
            var templates = project.Templates;
            _sourceDoc = sourceDoc;
            _mainDocumentPart = sourceDoc.MainDocumentPart;
            _mediaPath = mediaPath;
            //Add the document, body and section properties to the working document
            _document = _mainDocumentPart.Document = new DocumentFormat.OpenXml.Wordprocessing.Document();
            _body = _document.AppendChild(new DocumentFormat.OpenXml.Wordprocessing.Body());
            PageSize pageSize = GetPageSize(project);
            PageMargin pageMargin = new PageMargin() { Left = PageMarginLeft, Bottom = PageMarginBottom, Top = PageMarginTop, Right = PageMarginRight };


            // The body was created just above, so this lookup finds nothing here and the first
            // branch builds the section properties with the page size and margins.
            var sp = _body.Descendants<SectionProperties>().FirstOrDefault();
            if (sp == null)
            {
                var _sectionProperties = new SectionProperties();
                _sectionProperties.AppendChild(pageSize);
                _sectionProperties.AppendChild(pageMargin);
                _body.Append(_sectionProperties);
            }
            else
            {
                sp.AppendChild(pageSize);
                sp.AppendChild(pageMargin);
            }
            // Margins are in twips (1440 per inch), so a HeaderFooterMargin of 0.5 gives 720; the
            // uint cast truncates fractions, e.g. 0.3 gives 432. The pageMargin object is already
            // in the tree, so setting it after appending still takes effect.
            pageMargin.Header = (uint)(1440 * project.ReportSettings.HeaderFooterMargin);
            pageMargin.Footer = (uint)(1440 * project.ReportSettings.HeaderFooterMargin);
            //Get the lesson
            Lesson lesson = ConnectionInformation.Lesson;
            //Get the default map as a collection of storyboards
            var defaultMap = lesson.Maps.DefaultMap;
            // Storyboard names in map order; each is used as a key into lesson.Storyboards, so the
            // report follows the map's sequence.
            var storyboardList = defaultMap.ToArray();

            // Header and footer are built before the storyboards because they need
            // _mainDocumentPart and _body set and attach their references to the section
            // properties created above.
            if (project.ReportSettings.UseHeader) ReportDocument.ProcessHeader(project.Header);
            if (project.ReportSettings.UseFooter) ReportDocument.ProcessFooter(project.Footer);

            //Find the root template (all storyboards)
            var allSbTemplate = templates.Find(x => x.StoryboardType?.ToLower() == "all");
            // First pass filters storyboards so the second pass knows the final count for
            // page-break placement.
            var sbList = new List<Storyboard>();
            //For each storyboard...
            foreach (var sbName in storyboardList)
            {
                var sb = lesson.Storyboards[sbName];
                var currentSBTemplate = templates.Find(x => x.StoryboardType?.ToLower() == sb.SBType?.ToLower());
                // A type listed in AllTemplateExclusions (case-insensitive) is dropped completely,
                // even if it has its own template. Otherwise it is kept only if some template
                // would render it: the "all" template exists or one matches its type.
                if (!ProjectVariables.ProjectData.ReportSettings.AllTemplateExclusions.Contains(sb.SBType, StringComparer.OrdinalIgnoreCase))
                {
                    if (allSbTemplate != null || currentSBTemplate != null) sbList.Add(sb);
                }
            }
            // Second pass over the kept storyboards renders the common content first, then the
            // type-specific content.
            for (int i = 0; i < sbList.Count; i++)
            {
                Storyboard sb = ( Storyboard )sbList[i];

                //Find the matching template
                var matchingSbTemplate = templates.Find(x => x.StoryboardType?.ToLower() == sb.SBType?.ToLower());

                if (allSbTemplate != null)
                {
                    //Process the all storyboards template
                    ProcessFormatCollection(allSbTemplate.DocumentFormatCollection, _mainDocumentPart, _body, null, sb);
                }
                //Remove the last paragraph of the body if it holds no text, image, drawing or page break.
                var par = _body.Elements<Paragraph>().LastOrDefault();
                if (par != null)
                {
                    // A run counts as content if it has non-whitespace text, a page break, a
                    // drawing or a picture; a paragraph with no runs at all counts as empty and is
                    // removed. This check runs even when there is no "all" template, in which case
                    // it looks at the last paragraph left by the previous storyboard.
                    bool hasText = par.Descendants<Run>().Any(run =>
                        !string.IsNullOrWhiteSpace(run.InnerText) ||
                        run.Descendants<Break>().Any(br => br.Type?.Value == BreakValues.Page) ||
                        run.Descendants<DocumentFormat.OpenXml.Wordprocessing.Drawing>().Any() ||
                        run.Descendants<DocumentFormat.OpenXml.Wordprocessing.Picture>().Any());
                    if (!hasText) par.Remove();
                }
                // Type-specific content is appended after the common content and after the empty
                // paragraph has been trimmed.
                if (matchingSbTemplate != null)
                {
                    //Process the storyboard type template
                    ProcessFormatCollection(matchingSbTemplate.DocumentFormatCollection, _mainDocumentPart, _body, null, sb);
                }
                //If the instructor has selected page break after storyboard and it is NOT the last template, then make an OpenXML element that is a styled page break.
                if (ProjectVariables.ProjectData.ReportSettings.PageBreakRule == PageBreakRules.AfterStoryboard & i < sbList.Count - 1)
                {
                    Run newRun = new Run();
                    DocumentFormat.OpenXml.Wordprocessing.Break pageBreak = new DocumentFormat.OpenXml.Wordprocessing.Break() { Type = DocumentFormat.OpenXml.Wordprocessing.BreakValues.Page };
                    newRun.Append(pageBreak);
                    Paragraph newParagraph = new Paragraph();
                    newParagraph.Append(newRun);
                    _body.Append(newParagraph);
                }
            }
            // Proofing is applied after all content exists, so the language reaches every
            // generated run, including those in the header and footer parts built earlier.
            MarkProofingDirty();
            // The section properties were appended before any storyboard content and now sit ahead
            // of it; in WordprocessingML they must be the body's last child, so this runs last
            // with nothing appended after it.
            MoveSectionPropertiesToEnd();
        }

        /// <summary>
        /// Does nothing unless spell-check is enabled; otherwise it sets the proof state to dirty
        /// in the settings part, then stamps en-US as the default language and on generated runs.
        /// </summary>
        private static void MarkProofingDirty()
        {
            if (_mainDocumentPart == null) return;
            // The != true test also returns when ProjectData or ReportSettings is null, not only
            // when the flag is false.
            if (ProjectVariables.ProjectData?.ReportSettings?.EnableSpellCheck != true)
            {
                return;
            }


            var documentSettingsPart = _mainDocumentPart.DocumentSettingsPart;
            if (documentSettingsPart == null)
            {
                documentSettingsPart = _mainDocumentPart.AddNewPart<DocumentSettingsPart>();
            }
            if (documentSettingsPart.Settings == null)
            {
                documentSettingsPart.Settings = new Settings();
            }

            // Replace any existing proofing state so Word checks the generated content again.
            documentSettingsPart.Settings.RemoveAllChildren<DocumentFormat.OpenXml.Wordprocessing.ProofState>();
            documentSettingsPart.Settings.AppendChild(new DocumentFormat.OpenXml.Wordprocessing.ProofState
            {
                Spelling = ProofingStateValues.Dirty,
                Grammar = ProofingStateValues.Dirty
            });
            // Saves the settings part so the new proof state is written even though it was changed
            // outside the main document tree.
            documentSettingsPart.Settings.Save();
            EnsureDefaultProofingLanguage("en-US");
            EnsureProofingLanguageOnGeneratedRuns("en-US");
        }

        /// <summary>
        /// Walks styles, then docDefaults, then rPrDefault, then rPr, creating any missing level,
        /// and sets the default run language for all three script classes.
        /// </summary>
        private static void EnsureDefaultProofingLanguage(string language)
        {
            if (_mainDocumentPart == null) return;

            var stylesPart = _mainDocumentPart.StyleDefinitionsPart;
            if (stylesPart == null)
            {
                stylesPart = _mainDocumentPart.AddNewPart<StyleDefinitionsPart>();
            }
            if (stylesPart.Styles == null)
            {
                stylesPart.Styles = new Styles();
            }

            var docDefaults = stylesPart.Styles.GetFirstChild<DocDefaults>();
            if (docDefaults == null)
            {
                docDefaults = new DocDefaults();
                // Prepended because docDefaults must come before style definitions in the styles
                // part.
                stylesPart.Styles.PrependChild(docDefaults);
            }

            var defaultRunProperties = docDefaults.GetFirstChild<RunPropertiesDefault>();
            if (defaultRunProperties == null)
            {
                defaultRunProperties = new RunPropertiesDefault();
                docDefaults.AppendChild(defaultRunProperties);
            }

            var baseStyle = defaultRunProperties.GetFirstChild<RunPropertiesBaseStyle>();
            if (baseStyle == null)
            {
                baseStyle = new RunPropertiesBaseStyle();
                defaultRunProperties.AppendChild(baseStyle);
            }

            // Existing language settings are removed first so the base style ends up with exactly
            // one lang element.
            baseStyle.RemoveAllChildren<Languages>();
            baseStyle.AppendChild(new Languages
            {
                Val = language,
                EastAsia = language,
                Bidi = language
            });
            stylesPart.Styles.Save();
        }

        /// <summary>
        /// Covers the main document and every header and footer part, since each holds its own
        /// runs.
        /// </summary>
        private static void EnsureProofingLanguageOnGeneratedRuns(string language)
        {
            if (_mainDocumentPart == null) return;

            ApplyProofingLanguage(_mainDocumentPart.Document, language);
            foreach (var headerPart in _mainDocumentPart.HeaderParts)
            {
                ApplyProofingLanguage(headerPart.Header, language);
            }
            foreach (var footerPart in _mainDocumentPart.FooterParts)
            {
                ApplyProofingLanguage(footerPart.Footer, language);
            }
        }

        /// <summary>
        /// Runs marked NoProof are skipped and keep no language, so the page-number field runs stay
        /// excluded from checking.
        /// </summary>
        private static void ApplyProofingLanguage(OpenXmlElement root, string language)
        {
            if (root == null) return;

            foreach (var run in root.Descendants<Run>())
            {
                var runProperties = run.GetFirstChild<RunProperties>();
                if (runProperties != null && runProperties.GetFirstChild<NoProof>() != null)
                {
                    continue;
                }

                if (runProperties == null)
                {
                    runProperties = new RunProperties();
                    // Run properties are prepended because rPr must be a run's first child before
                    // its text.
                    run.PrependChild(runProperties);
                }

                runProperties.RemoveAllChildren<Languages>();
                runProperties.AppendChild(new Languages
                {
                    Val = language,
                    EastAsia = language,
                    Bidi = language
                });
            }
        }

        /// <summary>
        /// Reuses the first existing header part or adds one, then replaces its content with a new
        /// Header, so repeated calls rebuild rather than append.
        /// </summary>
        public static void ProcessHeader(DocumentFormatCollection documentFormatCollection)
        {
            // Check if a Header part exists, if not create one
            var headerPart = _mainDocumentPart.GetPartsOfType<HeaderPart>().FirstOrDefault()
                             ?? _mainDocumentPart.AddNewPart<HeaderPart>();

            // Get the relationship ID of the header part
            string headerPartId = _mainDocumentPart.GetIdOfPart(headerPart);
            
            // Create the Header element
            headerPart.Header = new DocumentFormat.OpenXml.Wordprocessing.Header();

            ProcessFormatCollection(documentFormatCollection, headerPart, headerPart.Header);
            // The page number paragraph is added only when page numbers are on and placed in the
            // header, after the template content.
            if (ProjectVariables.ProjectData.ReportSettings.ShowPageNumbers && ProjectVariables.ProjectData.ReportSettings.PageNumberLocation == PageNumberLocations.Header)
            {
                Paragraph pageNumberParagraph = CreatePageNumberParagraph();
                headerPart.Header.Append(pageNumberParagraph);
            }

            // Add the header reference to the document part
            var sectionProperties = _mainDocumentPart.Document.Body.Descendants<SectionProperties>().FirstOrDefault();
            // Fallback for a body without section properties, using the PageWidth and PageHeight
            // values rather than GetPageSize; from ProcessLesson this branch does not run because
            // the section properties already exist.
            if (sectionProperties == null)
            {
                sectionProperties = new SectionProperties();
                sectionProperties.AppendChild(new PageSize() { Width = PageWidth, Height = PageHeight });
                sectionProperties.AppendChild(new PageMargin() { Left = PageMarginLeft, Bottom = PageMarginBottom, Top = PageMarginTop, Right = PageMarginRight });
                _body.Append(sectionProperties);
            }
            // The reference is inserted at the front, ahead of the page size and margins in the
            // section properties.
            HeaderReference headerReference = new HeaderReference() { Type = HeaderFooterValues.Default, Id = headerPartId };
            sectionProperties.InsertAt(headerReference, 0);
        }

        /// <summary>
        /// Mirrors ProcessHeader for the footer: reuses or adds a footer part, rebuilds its
        /// content, adds optional page numbers, and references it from the section properties.
        /// </summary>
        public static void ProcessFooter(DocumentFormatCollection documentFormatCollection)
        {
            // Check if a Footer part exists, if not create one
            var footerPart = _mainDocumentPart.GetPartsOfType<FooterPart>().FirstOrDefault()
                             ?? _mainDocumentPart.AddNewPart<FooterPart>();

            // Get the relationship ID of the footer part
            string footerPartId = _mainDocumentPart.GetIdOfPart(footerPart);

            // Create the Footer element
            footerPart.Footer = new DocumentFormat.OpenXml.Wordprocessing.Footer();
            ProcessFormatCollection(documentFormatCollection, footerPart, footerPart.Footer);
            if (ProjectVariables.ProjectData.ReportSettings.ShowPageNumbers && ProjectVariables.ProjectData.ReportSettings.PageNumberLocation == PageNumberLocations.Footer)
            {
                Paragraph pageNumberParagraph = CreatePageNumberParagraph();
                footerPart.Footer.Append(pageNumberParagraph);
            }


            // Add the footer reference to the document part
            var sectionProperties = _mainDocumentPart.Document.Body.Descendants<SectionProperties>().FirstOrDefault();
            if (sectionProperties == null)
            {
                sectionProperties = new SectionProperties();
                sectionProperties.AppendChild(new PageSize() { Width = PageWidth, Height = PageHeight });
                sectionProperties.AppendChild(new PageMargin() { Left = PageMarginLeft, Bottom = PageMarginBottom, Top = PageMarginTop, Right = PageMarginRight });
                _body.Append(sectionProperties);
            }
            FooterReference footerReference = new FooterReference() { Type = HeaderFooterValues.Default, Id = footerPartId };
            // Inserted at index 0 like the header reference, so it lands ahead of the page size
            // and margins.
            sectionProperties.InsertAt(footerReference, 0);
        }
        
        /// <summary>
        /// Builds an end-justified "Page X of Y" paragraph from two literal text runs and two
        /// complex fields, PAGE and NUMPAGES.
        /// </summary>
        private static Paragraph CreatePageNumberParagraph()
        {
            Paragraph pageNumberParagraph = new Paragraph();
            ParagraphProperties paragraphProperties = new ParagraphProperties();
            Justification justification = new Justification() { Val = JustificationValues.End };
            paragraphProperties.Justification = justification;
            pageNumberParagraph.AppendChild(paragraphProperties);

            Run pageRun = new Run();
            // Space is preserved so the trailing space in "Page " is not trimmed and the number
            // does not run into the label.
            Run pageLabelRun = new Run(new Text("Page ") { Space = SpaceProcessingModeValues.Preserve });
            FieldCode pageFieldCode = new FieldCode() { Text = "PAGE   \\* MERGEFORMAT" };
            // Each field sits in one run as begin marker, instruction, separator, cached result
            // and end marker; the cached "1" shows until Word updates the fields. NoProof keeps
            // the run out of spell checking and out of ApplyProofingLanguage.
            pageRun.Append(
                new RunProperties(new NoProof()),
                new FieldChar() { FieldCharType = FieldCharValues.Begin },
                pageFieldCode,
                new FieldChar() { FieldCharType = FieldCharValues.Separate },
                new Text("1"),
                new FieldChar() { FieldCharType = FieldCharValues.End }
            );

            Run middleLabelRun = new Run(new Text(" of ") { Space = SpaceProcessingModeValues.Preserve });
            Run numPagesRun = new Run();
            FieldCode numPagesFieldCode = new FieldCode() { Text = "NUMPAGES   \\* MERGEFORMAT" };
            numPagesRun.Append(
                new RunProperties(new NoProof()),
                new FieldChar() { FieldCharType = FieldCharValues.Begin },
                numPagesFieldCode,
                new FieldChar() { FieldCharType = FieldCharValues.Separate },
                new Text("1"),
                new FieldChar() { FieldCharType = FieldCharValues.End }
            );

            // The order of the runs sets the visible text, e.g. "Page 3 of 10".
            pageNumberParagraph.Append(pageLabelRun, pageRun, middleLabelRun, numPagesRun);
            return pageNumberParagraph;
        }
        #endregion

    }
}
