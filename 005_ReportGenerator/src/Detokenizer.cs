/*
 * Expands placeholder tokens in report text into their final values, and emits RTF where a token
 * stands for a table or a list. DetokenizeString runs its steps in a fixed order: user-supplied
 * property values, the current date, an asset table and a text table built from the storyboard's
 * XML, a list of missing media files, and finally a fresh GUID. The two table builders share
 * AppendCellBorder and the RTF escaping helpers. The missing-media list walks the storyboard's
 * persisted properties recursively, resolves each asset path against a media folder, and reports
 * paths that exist neither as a file nor as a directory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Net;
using Impression.Persistence;

namespace ReportGenerator
{
    public class Detokenizer
    {
        /// <summary>
        /// Optional source for the table tokens and the missing-media scan. When it is null, both
        /// tables become empty and the scan falls back to ConnectionInformation.Storyboard.
        /// </summary>
        private Impression.Persistence.Storyboard _storyboard;

        /// <summary>
        /// Collection of tokens to replace
        /// </summary>
        private PersistedPropertiesCollection _tokens = new PersistedPropertiesCollection("properties");

        /// <summary>
        /// Constructor
        /// </summary>
		public Detokenizer(PersistedPropertiesCollection tokens, Impression.Persistence.Storyboard storyboard = null)
        {
            // Replaces the collection created by the field initializer, so that default is never
            // used once construction finishes.
            _tokens = tokens;
            _storyboard = storyboard;
        }

		/// <summary>
		/// Detokenize a string
		/// </summary>
		public string DetokenizeString(string source)
        {
            // Null or empty input is returned as is, so a null stays null and no token work or
            // storyboard serialization happens.
            if (string.IsNullOrEmpty(source))
                return source;

            // User tokens are replaced first, so a token value that itself contains %DATE% or a
            // table token is expanded by the later steps of this same call.
            foreach (string key in _tokens.PropertyNames)
            {
                source = source.ReplaceIgnoreCase(key, _tokens.GetString(key, ""));
            }

            // The date uses the report settings' format string, read at the moment of the call.
            source = source.ReplaceIgnoreCase("%DATE%", DateTime.Now.ToString(ProjectVariables.ProjectData.ReportSettings.DateTimeFormat));

            // Matches %ASSETS_TABLE% or a suffixed form such as %ASSETS_TABLE_PNG_JPG%, where the
            // underscore-separated suffix lists the extensions to keep. Only the first match in
            // the text is handled, so its filter decides which table replaces it.
            var tableMatch = Regex.Match(source, @"%ASSETS_TABLE(?:_(?<extensions>[A-Za-z0-9_]+))?%", RegexOptions.IgnoreCase);
            if (tableMatch.Success)
            {
                var extensionsGroup = tableMatch.Groups["extensions"];
                var filterExtensions = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

                if (extensionsGroup.Success)
                {
                    // For PNG_JPG the split gives PNG and JPG, stored lower-cased as png and jpg.
                    // With no suffix the set stays empty and every asset passes.
                    var entries = extensionsGroup.Value.Split(new[] { '_' });

                    foreach (string ext in entries)
                    {
                        filterExtensions.Add(ext.ToLower());
                    }
                }

                if (_storyboard != null)
                {
                    // The storyboard is serialized to XML, which is then searched
                    // case-insensitively for assetProp elements anywhere below the root.
                    var rootElement = _storyboard.ToXml(null, false);
                    var assetProps = XmlHelper.FindDescendantsIgnoreCase(rootElement, "assetProp");

                    GraphicTableData graphicTableData = new GraphicTableData();

                    foreach (var assetProp in assetProps)
                    {
                        var fileName = assetProp.GetAttribute("filename");
                        var propName = assetProp.GetAttribute("name");

                        // XmlElement.GetAttribute returns an empty string for a missing attribute,
                        // so assets with no filename are skipped here.
                        if (string.IsNullOrWhiteSpace(fileName))
                            continue;

                        if (filterExtensions.Count > 0)
                        {
                            // A filename like img/Photo.PNG yields PNG and then png, which passes
                            // a png filter. A file with no extension yields an empty string and is
                            // dropped whenever a filter is set.
                            var ext = Path.GetExtension(fileName)
                                          .TrimStart('.')
                                          .ToLower();

                            if (!filterExtensions.Contains(ext))
                                continue;
                        }

                        // Description and notes come from the first direct child named description
                        // or source. A missing child gives an empty cell.
                        string description = XmlHelper.GetFirstChildByNameIgnoreCase(assetProp, "description")?.InnerText ?? string.Empty;
                        string notes = XmlHelper.GetFirstChildByNameIgnoreCase(assetProp, "source")?.InnerText ?? string.Empty;

                        var tableRow = new GraphicTableRow
                        {
                            PropertyName = propName,
                            Filename = fileName,
                            Description = description,
                            Notes = notes,
                        };

                        graphicTableData.Add(tableRow);
                    }

                    string resultTable = "";

                    if (graphicTableData.Count > 0)
                    {
                        // Any failure while building the RTF leaves an empty replacement, so the
                        // token is removed rather than stopping detokenization.
                        try
                        {
                            resultTable = GenerateAssetsTable(graphicTableData, ProjectVariables.ProjectData.ReportSettings.Orientation);
                        }
                        catch
                        {
                            resultTable = "";
                        }
                    }

                    // With no matching assets, resultTable stays empty and the token is still
                    // removed from the text.
                    source = source.ReplaceIgnoreCase(tableMatch.Value, resultTable);
                }
                else
                {
                    // Without a storyboard there is nothing to list, so the token is simply
                    // removed.
                    source = source.ReplaceIgnoreCase(tableMatch.Value, "");
                }
            }

            /// Get Text Table
            if (source.Contains("%TEXT_TABLE%"))
            { 
				// The presence check above is case-sensitive, so only the upper-case token starts
				// this step, although the replacement below ignores case.
				var textTableData = new TextTableData();
				if (_storyboard != null)
				{ 
					var rootElement = _storyboard.ToXml(null, false);
					// Each stringProp element anywhere in the storyboard XML becomes a candidate
					// row, named by its name attribute.
					var elements = XmlHelper.FindDescendantsIgnoreCase(rootElement, "stringProp");

					foreach (var element in elements)
					{
						var elementName = element.GetAttribute("name");
						// InnerText joins the text of the element and all its descendant nodes, so
						// any child elements contribute only their text.
						var text = element.InnerText ?? string.Empty;

						// Only add rows if text is not empty or whitespace
						if (!string.IsNullOrWhiteSpace(text))
						{
							var tableRow = new TextTableRow
							{
								PropertyName = elementName,
								Text = text
							};

							textTableData.Add(tableRow);
						}
					}
				}
				// GenerateTextTable rejects empty data, so the count check picks an empty
				// replacement instead. Unlike the asset table, an exception from this builder is
				// not caught here.
				string tableOfContents = textTableData.Count > 0
				? GenerateTextTable(textTableData, ProjectVariables.ProjectData.ReportSettings.Orientation)
				: string.Empty;

				source = source.ReplaceIgnoreCase("%TEXT_TABLE%", tableOfContents);
			}

            // Add Missing Paths
            if (source.Contains("%MISSING_MEDIA%"))
                source = source.ReplaceIgnoreCase("%MISSING_MEDIA%", GetMissingMediaList());

			/// Get GUID
			source = source.ReplaceIgnoreCase("%NEW_GUID%", Guid.NewGuid().ToString("D"));

			// Before returning, the GUID token is replaced with a value generated once per call in
			// the hyphenated D form, so every call produces a different GUID.
			return source;
        }

        /// <summary>
        /// Builds a two-column RTF table of property names and their text: a bold header row, then
        /// one row per item. Null or empty data throws ArgumentException before the try block, so
        /// that exception is not wrapped. Any later failure is rethrown as
        /// InvalidOperationException with the original as its inner exception.
        /// </summary>
        public string GenerateTextTable(TextTableData data, PageOrientation orientation)
        {
            if (data == null || data.Count == 0)
            {
                throw new ArgumentException("Data cannot be null or empty", nameof(data));
            }

            try
            {
                // Widths are in twips, the unit RTF uses. Portrait 11240 gives a 2810 name column
                // and an 8430 text column; landscape 14840 gives 3710 and 11130.
                int totalColumnWidth = orientation == PageOrientation.Landscape ? 14840 : 11240;
                int propertyNameWidth = totalColumnWidth / 4;
                int textWidth = totalColumnWidth - propertyNameWidth;

                System.Text.StringBuilder rtfBuilder = new System.Text.StringBuilder();

                // Start RTF with default paragraph properties
                rtfBuilder.Append(@"\pard\par ");

                /// Add table header
                rtfBuilder.Append(@"\trowd\trgaph108\trleft0");
                // AppendCellBorder takes each cell's right edge, so the second call receives the
                // running sum, which equals the total width.
                AppendCellBorder(rtfBuilder, propertyNameWidth);
                AppendCellBorder(rtfBuilder, propertyNameWidth + textWidth);
                rtfBuilder.Append(@"\b ");
                // \pard resets paragraph settings and \intbl marks the paragraph as table content.
                // Each \cell closes a cell, and \row closes the row defined by the preceding
                // \trowd.
                rtfBuilder.Append(@"\pard\intbl\b Property Name\cell Text\cell\row");
                rtfBuilder.Append(@"\b0 ");

                // Iterate through the data and add each entry to the RTF rows
                foreach (var item in data)
                {
                    // An empty name becomes a single space so the cell still has content. Real
                    // names are HTML-decoded and escaped.
                    string propertyName = string.IsNullOrEmpty(item.PropertyName) ? " " : EscapeRtfTableCellText(item.PropertyName);
                    string text = string.IsNullOrEmpty(item.Text) ? " " : item.Text;
                    
                    // The check runs on the raw text, before any escaping or HTML decoding.
                    if(text.IsHtmlText())
                    { 
                        // Text detected as HTML is converted to RTF and inserted without further
                        // escaping. Plain text is HTML-decoded and escaped, and its newlines
                        // become \line so they stay inside the cell.
                        text = text.ConvertTextToRTF();
                    }
                    else
                    {
                        text = EscapeRtfTableCellText(text);
                    }

					// The full row and cell definitions are repeated for each row, because RTF
					// defines cells per row.
					rtfBuilder.Append(@"\trowd\trgaph108\trleft0");
                    AppendCellBorder(rtfBuilder, propertyNameWidth);
                    AppendCellBorder(rtfBuilder, propertyNameWidth + textWidth);
                    rtfBuilder.Append(@"\pard\intbl "); // Ensure text alignment within the cell
                    rtfBuilder.Append(propertyName);
                    rtfBuilder.Append(@"\cell ");
                    rtfBuilder.Append(text);
                    rtfBuilder.Append(@"\cell\row");
                }

                // End the RTF document
                rtfBuilder.Append(@"\pard\par ");

                // The result has no {\rtf1 header group, so it is a fragment meant to be spliced
                // into an existing RTF document.
                return rtfBuilder.ToString();
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("An error occurred while generating the text table.", ex);
            }
        }

        /// <summary>
        /// Builds a four-column RTF table of asset property name, filename, description and notes,
        /// with a bold header row. The argument check and the exception wrapping follow the same
        /// pattern as GenerateTextTable.
        /// </summary>
        public string GenerateAssetsTable(GraphicTableData data, PageOrientation orientation)
        {
            if (data == null || data.Count == 0)
            {
                throw new ArgumentException("Data cannot be null or empty", nameof(data));
            }

            try
            {
                int totalColumnWidth = orientation == PageOrientation.Landscape ? 14840 : 11240; 
                int propertyNameWidth = totalColumnWidth / 4;
                // Each column takes a quarter of the page width: 2810 twips in portrait and 3710
                // in landscape. Both divide exactly, so the last right edge equals the full width.
                int filenameWidth = totalColumnWidth / 4;
                int descriptionWidth = totalColumnWidth / 4;
                int notesWidth = totalColumnWidth / 4;

                System.Text.StringBuilder rtfBuilder = new System.Text.StringBuilder();

                // Start RTF with default paragraph properties
                rtfBuilder.Append(@"\pard\par ");

                // Add table header
                rtfBuilder.Append(@"\trowd\trgaph108\trleft0");
                AppendCellBorder(rtfBuilder, propertyNameWidth);
                AppendCellBorder(rtfBuilder, propertyNameWidth + filenameWidth);
                AppendCellBorder(rtfBuilder, propertyNameWidth + filenameWidth + descriptionWidth);
                // Right edges are cumulative, giving 2810, 5620, 8430 and 11240 in portrait.
                AppendCellBorder(rtfBuilder, propertyNameWidth + filenameWidth + descriptionWidth + notesWidth);

                rtfBuilder.Append(@"\b "); // Start bold text
                rtfBuilder.Append(@"\pard\intbl\b Property Name\cell Filename\cell Description\cell Notes\cell\row");
                rtfBuilder.Append(@"\b0 "); // End bold text

                // Iterate through the data and add each entry to the RTF rows
                foreach (var item in data)
                {
                    // Null fields become empty strings, and escaping turns empty input into empty
                    // output. Cells can therefore be blank here, unlike the text table's
                    // single-space placeholder.
                    string propertyName = item.PropertyName ?? string.Empty;
                    string filename = item.Filename ?? string.Empty;
                    string description = item.Description ?? string.Empty;
                    string notes = item.Notes ?? string.Empty;

                    rtfBuilder.Append(@"\trowd\trgaph108\trleft0");
                    AppendCellBorder(rtfBuilder, propertyNameWidth);
                    AppendCellBorder(rtfBuilder, propertyNameWidth + filenameWidth);
                    AppendCellBorder(rtfBuilder, propertyNameWidth + filenameWidth + descriptionWidth);
                    AppendCellBorder(rtfBuilder, propertyNameWidth + filenameWidth + descriptionWidth + notesWidth);
                    rtfBuilder.Append(@"\pard\intbl "); // Ensure text alignment within the cell
                    rtfBuilder.Append(EscapeRtfTableCellText(propertyName));
                    rtfBuilder.Append(@"\cell ");
                    rtfBuilder.Append(EscapeRtfTableCellText(filename));
                    rtfBuilder.Append(@"\cell ");
                    rtfBuilder.Append(EscapeRtfTableCellText(description));
                    rtfBuilder.Append(@"\cell ");
                    rtfBuilder.Append(EscapeRtfTableCellText(notes));
                    rtfBuilder.Append(@"\cell\row");
                }

                // End the RTF document
                rtfBuilder.Append(@"\pard\par ");

                return rtfBuilder.ToString();
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("An error occurred while generating the RTF table.", ex);
            }
        }

		// Helper method to append RTF cell borders
		private void AppendCellBorder(System.Text.StringBuilder rtfBuilder, int cellWidth)
		{
			// Every cell gets single-line borders 10 twips wide on all four sides.
			rtfBuilder.Append(@"\clbrdrt\brdrs\brdrw10"); // Top border
			rtfBuilder.Append(@"\clbrdrl\brdrs\brdrw10"); // Left border
			rtfBuilder.Append(@"\clbrdrb\brdrs\brdrw10"); // Bottom border
			rtfBuilder.Append(@"\clbrdrr\brdrs\brdrw10"); // Right border
			// \cellx gives the cell's right edge measured from the row's left edge, not the cell's
			// own width, so callers pass running totals.
			rtfBuilder.Append(@"\cellx" + cellWidth.ToString()); // Set the width of the cell
		}

		// String escape method for RTF
		private string EscapeRtfText(string text) => EscapeRtfText(text, @"\par ");

		/// <summary>
		/// Inside a table cell a newline becomes \line, a break within the same paragraph. The
		/// one-argument overload uses \par instead, for text outside tables.
		/// </summary>
		private string EscapeRtfTableCellText(string text) => EscapeRtfText(text, @"\line ");

		/// <summary>
		/// Turns text into RTF-safe content. It first decodes HTML entities, so &amp;amp; becomes
		/// &amp;, then escapes RTF control characters and encodes every character beyond ASCII.
		/// </summary>
		private string EscapeRtfText(string text, string lineBreakReplacement)
		{
			if (string.IsNullOrEmpty(text))
				return string.Empty;

			string decoded = WebUtility.HtmlDecode(text);

			var sb = new System.Text.StringBuilder();

			foreach (char c in decoded)
			{
				switch (c)
				{
					case '\\':
						// Backslash and braces are RTF syntax, so each gets a preceding backslash
						// to appear literally.
						sb.Append(@"\\");
						break;
					case '{':
						sb.Append(@"\{");
						break;
					case '}':
						sb.Append(@"\}");
						break;
					case '\n':
						sb.Append(lineBreakReplacement);
						break;
					// Carriage returns are dropped, so a Windows CRLF produces a single line break
					// from its LF.
					case '\r':
						break;
					default:
						if (c <= 127)
						{
							sb.Append(c);
						}
						else
						{
							// \u followed by decimal unicode, then an ANSI placeholder
							sb.Append($@"\u{(int)c}?");
						}
						break;
				}
			}

			return sb.ToString();
		}

		/// <summary>
		/// Lists asset paths referenced by the storyboard that cannot be found under the resolved
		/// media folder, joined with \line breaks. An empty media path returns an empty string
		/// without checking any files.
		/// </summary>
		private string GetMissingMediaList()
		{
            string mediaPath = GetResolvedMediaPath();

            if (string.IsNullOrWhiteSpace(mediaPath))
                return string.Empty;

            var missingMedia = new List<string>();
            // Shared across the whole walk, so each resolved path is checked and reported at most
            // once, compared case-insensitively.
            var checkedFiles = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            // Falls back to the connection's storyboard when this instance was created without
            // one.
            Impression.Persistence.Storyboard storyboardForDetection = _storyboard ?? ConnectionInformation.Storyboard;

            if (storyboardForDetection != null)
            {
                AddMissingMediaFromStoryboard(missingMedia, checkedFiles, mediaPath, storyboardForDetection);
            }

            // Each display path is escaped with the paragraph-break variant before the paths are
            // joined.
            return string.Join(@"\line ", missingMedia.Select(EscapeRtfText));
        }

        /// <summary>
        /// Starts the walk at the storyboard's own properties, then moves on to its children.
        /// </summary>
        private static void AddMissingMediaFromStoryboard(List<string> missingMedia, HashSet<string> checkedFiles, string mediaPath, Impression.Persistence.Storyboard storyboard)
        {
            if (storyboard == null)
                return;

            AddMissingMediaFromProperties(missingMedia, checkedFiles, mediaPath, storyboard.Properties);
            AddMissingMediaFromChildren(missingMedia, checkedFiles, mediaPath, storyboard.Children);
        }

        /// <summary>
        /// Each child is walked as a property collection.
        /// </summary>
        private static void AddMissingMediaFromChildren(List<string> missingMedia, HashSet<string> checkedFiles, string mediaPath, ChildElementCollection children)
        {
            if (children == null)
                return;

            foreach (var child in children)
            {
                AddMissingMediaFromProperties(missingMedia, checkedFiles, mediaPath, child);
            }
        }

        /// <summary>
        /// Dispatches on the runtime type of each property value. Assets and packages are checked,
        /// nested property collections and child collections are walked recursively, and any other
        /// value is ignored.
        /// </summary>
        private static void AddMissingMediaFromProperties(List<string> missingMedia, HashSet<string> checkedFiles, string mediaPath, PersistedPropertiesCollection properties)
        {
            if (properties == null)
                return;

            foreach (string propertyName in properties.PropertyNames)
            {
                object propertyValue = properties.GetValue(propertyName);

                if (propertyValue is AssetData asset)
                {
                    AddMissingMediaFromAsset(missingMedia, checkedFiles, mediaPath, asset, string.Empty);
                }
                else if (propertyValue is PackageData package)
                {
                    AddMissingMediaFromPackage(missingMedia, checkedFiles, mediaPath, package);
                }
                else if (propertyValue is PersistedPropertiesCollection nestedProperties)
                {
                    AddMissingMediaFromProperties(missingMedia, checkedFiles, mediaPath, nestedProperties);
                }
                else if (propertyValue is ChildElementCollection nestedChildren)
                {
                    AddMissingMediaFromChildren(missingMedia, checkedFiles, mediaPath, nestedChildren);
                }
            }
        }

        /// <summary>
        /// A package with neither a folder name nor any media file contributes nothing. Otherwise
        /// its asset paths are resolved relative to the package folder.
        /// </summary>
        private static void AddMissingMediaFromPackage(List<string> missingMedia, HashSet<string> checkedFiles, string mediaPath, PackageData package)
        {
            if (package == null)
                return;

            if (string.IsNullOrWhiteSpace(package.FolderName) && AssetHasNoMedia(package.Asset))
                return;

            AddMissingMediaFromAsset(missingMedia, checkedFiles, mediaPath, package.Asset, package.FolderName);
        }

        /// <summary>
        /// Checks the asset's own file and, when media options exist, its captions file, both
        /// prefixed with the containing folder.
        /// </summary>
        private static void AddMissingMediaFromAsset(List<string> missingMedia, HashSet<string> checkedFiles, string mediaPath, AssetData asset, string containingFolder)
        {
            if (asset == null)
                return;

            AddMissingMediaFile(missingMedia, checkedFiles, mediaPath, CombineAssetPath(containingFolder, asset.Filename));

            if (asset.MediaOptions != null)
            {
                AddMissingMediaFile(missingMedia, checkedFiles, mediaPath, CombineAssetPath(containingFolder, asset.MediaOptions.CaptionsFile));
            }
        }

        /// <summary>
        /// True when neither the filename nor a captions file names a real file, judged by the same
        /// rule as IsEmptyAssetFilename.
        /// </summary>
        private static bool AssetHasNoMedia(AssetData asset)
        {
            if (asset == null)
                return true;

            return IsEmptyAssetFilename(asset.Filename)
                && (asset.MediaOptions == null || IsEmptyAssetFilename(asset.MediaOptions.CaptionsFile));
        }

        /// <summary>
        /// Takes the connection's media path, or the active lesson's when that is blank. It then
        /// applies the user tokens and %DATE% exactly as the first steps of DetokenizeString do, so
        /// a tokenized media folder resolves to the same location the report text would show.
        /// </summary>
        private string GetResolvedMediaPath()
        {
            string mediaPath = ConnectionInformation.MediaPath;

            if (string.IsNullOrWhiteSpace(mediaPath))
            {
                // Null-conditional access gives an empty string when there is no core info or no
                // active lesson.
                mediaPath = ConnectionInformation.CoreInfo?.ActiveLesson?.MediaPath ?? string.Empty;
            }

            foreach (string key in _tokens.PropertyNames)
            {
                mediaPath = mediaPath.ReplaceIgnoreCase(key, _tokens.GetString(key, ""));
            }

            return mediaPath.ReplaceIgnoreCase("%DATE%", DateTime.Now.ToString(ProjectVariables.ProjectData.ReportSettings.DateTimeFormat));
        }

        /// <summary>
        /// Joins a package folder and an asset filename. Folder Pkg/ with /pkg/a.mp4 gives
        /// pkg/a.mp4 unchanged, because the filename already starts with the folder. Folder Pkg
        /// with a.mp4 gives Pkg, the platform separator, then a.mp4.
        /// </summary>
        private static string CombineAssetPath(string folder, string filename)
        {
            if (IsEmptyAssetFilename(filename))
                return string.Empty;

            // Leading separators are removed so that Path.Combine does not treat the filename as
            // rooted and discard the folder.
            filename = filename.Trim().TrimStart('\\', '/');

            if (string.IsNullOrWhiteSpace(folder))
                return filename;

            folder = folder.Trim().TrimEnd('\\', '/');

            if (PathStartsWithFolder(filename, folder))
                return filename;

            return Path.Combine(folder, filename);
        }

        /// <summary>
        /// Compares case-insensitively, with both separators normalized to forward slashes, and
        /// requires a whole folder segment. Pkg matches Pkg/a.mp4 and Pkg itself, but not
        /// Pkg2/a.mp4.
        /// </summary>
        private static bool PathStartsWithFolder(string filename, string folder)
        {
            if (string.IsNullOrWhiteSpace(filename) || string.IsNullOrWhiteSpace(folder))
                return false;

            string normalizedFilename = filename.Replace('\\', '/').TrimStart('/');
            string normalizedFolder = folder.Replace('\\', '/').Trim('/');

            return normalizedFilename.StartsWith(normalizedFolder + "/", StringComparison.OrdinalIgnoreCase)
                || string.Equals(normalizedFilename, normalizedFolder, StringComparison.OrdinalIgnoreCase);
        }

        private static void AddMissingMediaFile(List<string> missingMedia, HashSet<string> checkedFiles, string mediaPath, string assetPath)
        {
            if (IsEmptyAssetFilename(assetPath))
                return;

            // Leading separators are stripped and forward slashes become the platform separator. A
            // path that is still rooted after that, such as one with a drive letter, is checked as
            // is; all others are placed under the media folder.
            string normalizedAssetPath = assetPath.Trim().TrimStart('\\', '/').Replace('/', Path.DirectorySeparatorChar);
            // The reported form keeps the original path, written with forward slashes.
            string displayAssetPath = assetPath.Replace('\\', '/');
            string resolvedPath = Path.IsPathRooted(normalizedAssetPath) ? normalizedAssetPath : Path.Combine(mediaPath, normalizedAssetPath);

            // HashSet.Add returns false for a path already seen, so duplicates are neither
            // rechecked nor reported twice.
            if (!checkedFiles.Add(resolvedPath))
                return;

            // An existing file or an existing directory counts as present.
            if (!File.Exists(resolvedPath) && !Directory.Exists(resolvedPath))
            {
                missingMedia.Add(displayAssetPath);
            }
        }

        /// <summary>
        /// Blank names count as no file, as does the placeholder value file in any case and with
        /// surrounding spaces.
        /// </summary>
        private static bool IsEmptyAssetFilename(string filename)
        {
            if (string.IsNullOrWhiteSpace(filename))
                return true;

            return string.Equals(filename.Trim(), "file", StringComparison.OrdinalIgnoreCase);
        }
    }
}
