using System.IO;
using HtmlAgilityPack;
using System.Windows;
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace ImpressionScribe
{
    /// <summary>
    /// Loads an HTML storyboard template and reads or replaces its title, layout, viewer markup,
    /// first style block and first script block. IsValid is set to false, and a message box is
    /// shown, when any of these sections is missing.
    /// </summary>
    public class TemplateParser
    {
        public const string TITLE_PATH = "//meta[@name='template-title']";
        public const string STYLE_PATH = "//style";
        public const string SCRIPT_PATH = "//script";
        public const string HTML_PATH = "//div[@id='viewer']";
        public const string LAYOUT_PATH = "//storyboard-definition";
        public const string NO_TITLE = "Title is missing or Empty";

        /// <summary>
        /// Validity of an HTML template. The class property may be used on a newly-created class.
        /// The object does not guarantee IsValid == true when its constructor exits. It makes its
        /// own attempt to determine if the template document is "valid." Invalid, in this context,
        /// only means the template does not conform to what we consider to be a valid precursor
        /// on which to build.
        /// </summary>
        /// <seealso cref="TemplateParser._doc"/>
        /// <seealso cref="TemplateParser._path"/>
        /// <seealso cref="TemplateParser.TITLE_PATH"/>
        /// <seealso cref="TemplateParser.STYLE_PATH"/>
        /// <seealso cref="TemplateParser.SCRIPT_PATH"/>
        /// <seealso cref="TemplateParser.HTML_PATH"/>
        /// <seealso cref="TemplateParser.LAYOUT_PATH"/>
        /// <returns>Returns if the document contains valid XPath paths.</returns>
        public bool IsValid { get; internal set; }

        /// <summary>
        /// This changes a process-wide HtmlAgilityPack setting, so it affects every HtmlDocument
        /// parsed afterwards, not only templates.
        /// </summary>
        public static void ConfigureHtmlAgilityPackForTemplates()
        {
            // ignore meta tags, because they break the parsing.
            if (HtmlNode.ElementsFlags.ContainsKey("meta"))
            {
                HtmlNode.ElementsFlags.Remove("meta");
            }
        }

        private string _path = "";
        private HtmlDocument _doc = new HtmlDocument();

        /// <summary>
        /// Loads the content of an HTML template for use. The document has some basic
        /// rules that it must satisfy in order to be considered a valid template. Static
        /// methods are available outside the class to display details about the document.
        /// </summary>
        /// <seealso cref="TemplateParser._doc"/>
        /// <seealso cref="TemplateParser._path"/>
        /// <seealso cref="TemplateParser.TITLE_PATH"/>
        /// <seealso cref="TemplateParser.STYLE_PATH"/>
        /// <seealso cref="TemplateParser.SCRIPT_PATH"/>
        /// <seealso cref="TemplateParser.HTML_PATH"/>
        /// <seealso cref="TemplateParser.LAYOUT_PATH"/>
        /// <param name="path">Path of the template's source document.</param>
        public TemplateParser(string path)
        {
            ConfigureHtmlAgilityPackForTemplates();
            _path = path;
            // Empty nodes are written out and the original tag case is kept, so a save changes the
            // source file as little as possible.
            _doc.OptionWriteEmptyNodes = true;
            _doc.OptionOutputOriginalCase = true;
            try
            {
                _doc.Load(path);
                if (_doc.ParseErrors.Count() > 0)
                {
                    string parseErrors = string.Empty;
                    foreach (var err in _doc.ParseErrors)
                    {
                        parseErrors += string.Format("Error on line: {0}; position: {1}; error: {2}\n", err.Line, err.LinePosition, err.Reason);
                    }
                    IsValid = false;
                    // Parse errors are thrown so they land in the single catch below, which shows
                    // the message. The constructor itself never throws.
                    throw new Exception(parseErrors);
                }
                IsValid = this.Validate();
            }
            catch (Exception e)
            {
                IsValid = false;
                Xceed.Wpf.Toolkit.MessageBox.Show(e.Message, "Document Load Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Creates an HTML template for use based on a template without a file.
        /// The document has some basic rules that it must satisfy in order to
        /// be considered a valid template. Static methods are available outside
        /// the class to display details about the document.
        /// </summary>
        /// <seealso cref="TemplateParser._doc"/>
        /// <seealso cref="TemplateParser._path"/>
        /// <seealso cref="TemplateParser.TITLE_PATH"/>
        /// <seealso cref="TemplateParser.STYLE_PATH"/>
        /// <seealso cref="TemplateParser.SCRIPT_PATH"/>
        /// <seealso cref="TemplateParser.HTML_PATH"/>
        /// <seealso cref="TemplateParser.LAYOUT_PATH"/>
        /// <param name="template">The HTML template. Can be loaded from the resource. </param>
        /// <param name="path">Path of the template's source document.</param>
        public TemplateParser(string template, string path, string className)
        {
            ConfigureHtmlAgilityPackForTemplates();
            _doc.OptionWriteEmptyNodes = true;
            _doc.OptionOutputOriginalCase = true;
            try
            {
                // Reduces the class name to letters and digits, with no leading digits. For
                // example "3-D Quiz!" becomes "DQuiz". A name made only of digits or symbols
                // becomes empty.
                className = Regex.Replace(className, @"[^A-Za-z0-9]+", "");
                className = className.TrimStart("0123456789".ToCharArray()); //keep only alphanumeric characters and ensure that the first character is not a number

                template = template.Replace("%CLASS_NAME%", className);

                _doc.LoadHtml(template);
                if (_doc.ParseErrors.Count() > 0)
                {
                    string parseErrors = string.Empty;
                    foreach (var err in _doc.ParseErrors)
                    {
                        parseErrors += string.Format("Error on line: {0}; position: {1}; error: {2}\n", err.Line, err.LinePosition, err.Reason);
                    }
                    IsValid = false;
                    throw new Exception(parseErrors);
                }
                IsValid = this.Validate();
            }
            catch (Exception e)
            {
                IsValid = false;
                Xceed.Wpf.Toolkit.MessageBox.Show(e.Message, "Document Load Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            // Set after the try block, so Path is kept even when loading fails.
            _path = path;
        }

        public string Path { get { return _path; } }

        #region get and set title
        /// <summary>
        /// Gets the template title from within the template document. If none is found, uses TemplateParser.NO_TITLE
        /// </summary>
        /// <seealso cref="TemplateParser.NO_TITLE"/>
        /// <param name="doc">the template document to use</param>
        /// <returns>title of selected template, if set. Blank if not set and empty.</returns>
        public static string _getTitle(HtmlDocument doc)
        {
            var node = doc.DocumentNode.SelectSingleNode(TITLE_PATH);
            if (node != null)
            {
                // A missing content attribute gives NO_TITLE. A title whose text equals NO_TITLE
                // cannot be told apart from a missing one.
                string s = node.GetAttributeValue("content", NO_TITLE) ?? NO_TITLE;
                if (s == NO_TITLE)
                {
                    System.Console.WriteLine(doc.ToString());
                }
                return s;
            }
            return NO_TITLE;
        }

        /// <summary>
        /// Attempts to set the title of the selected template. If none present, it creates it.
        /// </summary>
        /// <seealso cref="TemplateParser.TITLE_PATH"/>
        /// <param name="doc">The template document to use.</param>
        /// <param name="newTitle">The new title you wish to set.</param>
        public static void _setTitle(HtmlDocument doc, string newTitle)
        {
            HtmlNode node = doc.DocumentNode.SelectSingleNode(TITLE_PATH);
            if (node != null)
            {
                node.SetAttributeValue("content", newTitle);
            }
            else
            {
                node = doc.CreateElement("meta");
                node.SetAttributeValue("name", "template-title");
                node.SetAttributeValue("content", newTitle);

                var h = doc.DocumentNode.SelectSingleNode(TemplateParser.HTML_PATH);
                if (h != null)
                {
                    // A new title meta is placed just before the viewer div, or appended at the
                    // end of the document if there is no viewer.
                    h.ParentNode.InsertBefore(node, h);
                }
                else
                {
                    doc.DocumentNode.AppendChild(node);
                }
            }

        }
        /// <summary>
        /// Attempts to set the title of the current template. If none present, it creates it.
        /// </summary>
        /// <seealso cref="TemplateParser.TITLE_PATH"/>
        /// <param name="newTitle">The new title you wish to set.</param>
        public void SetTitle(string newTitle)
        {
            _setTitle(this._doc, newTitle);
        }

        /// <summary>
        /// Returns the current template's title. If none, uses TemplateParser.NO_TITLE.
        /// </summary>
        /// <seealso cref="TemplateParser.NO_TITLE"/>
        /// <returns>title of the current template, if set. Blank if not set and empty.</returns>
        public string GetTitle()
        {
            return _getTitle(this._doc);
        }
        #endregion // get and set title

        #region getters for contents
        /// <summary>
        /// Gets the layout from within the current template. If none found, returns an empty string instead.
        /// </summary>
        /// <returns>a string containing the html content for the "storyboard-definition" element.</returns>
        public string GetLayout()
        {
            // Returns the first match only. Surrounding whitespace is trimmed, so these getters do
            // not return the text exactly as stored.
            return this._doc.DocumentNode.SelectSingleNode(LAYOUT_PATH)?.InnerHtml?.Trim() ?? "";
        }

        /// <summary>
        /// Gets the html from within the current template. If none found, returns an empty string instead.
        /// </summary>
        /// <returns>a string containing the html content for the "viewer" element.</returns>
        public string GetHtml()
        {
            return this._doc.DocumentNode.SelectSingleNode(HTML_PATH)?.InnerHtml?.Trim() ?? "";
        }
        /// <summary>
        /// Gets the html code from within the current template. If none found, returns an empty string instead.
        /// </summary>
        /// <returns>a string containing the html content for the first "script" element.</returns>
        public string GetCode()
        {
            return this._doc.DocumentNode.SelectSingleNode(SCRIPT_PATH)?.InnerHtml?.Trim() ?? "";
        }

        /// <summary>
        /// Gets the style from within the current template. If none found, returns an empty string instead.
        /// </summary>
        /// <returns>a string containing the html content for the first "style" element.</returns>
        public string GetStyles()
        {
            return this._doc.DocumentNode.SelectSingleNode(STYLE_PATH)?.InnerHtml?.Trim() ?? "";
        }
        #endregion // getters for contents

        #region setters for newContents
        /// <summary>
        /// Attemts to store the layout in the selected template. To be able to save, this template must not be empty.
        /// </summary>
        /// <seealso cref="TemplateParser._path"/>
        /// <seealso cref="TemplateParser.SaveTemplate"/>
        /// <param name="newLayout">Layout to store.</param>
        public void SaveLayout(LayoutContent newLayout, string path)
        {
            if (this._saveLayout(newLayout))
                this.SaveTemplate(path);
            else MessageBox.Show("Could not find layout element.");
        }
        public void SaveLayout(string newLayout, string path)
        {
            SaveLayout(new LayoutContent(newLayout), path);
        }

        /// <summary>
        /// Attemts to store the layout in the selected template. To be able to save, this template must not be empty.
        /// </summary>
        /// <seealso cref="TemplateParser._path"/>
        /// <seealso cref="TemplateParser.SaveTemplate"/>
        /// <param name="newLayout">Layout to store.</param>
        public void SaveLayout(LayoutContent newLayout)
        {
            if (this._saveLayout(newLayout))
                this.SaveTemplate();
            else MessageBox.Show("Could not find layout element.");
        }
        public void SaveLayout(string newLayout)
        {
            SaveLayout(new LayoutContent(newLayout));
        }

        /// <summary>
        /// Attemts to store the html in the selected template. To be able to save, this template must not be empty.
        /// </summary>
        /// <seealso cref="TemplateParser._path"/>
        /// <seealso cref="TemplateParser.SaveTemplate"/>
        /// <param name="newHtml">HTML to store.</param>
        public void SaveHtml(HtmlContent newHtml)
        {
            if (this._saveHtml(newHtml))
                this.SaveTemplate();
            else MessageBox.Show("Could not find body element.");
        }
        /// <summary>
        /// Attemts to store the style in the selected template. To be able to save, this template must not be empty.
        /// </summary>
        /// <seealso cref="TemplateParser._path"/>
        /// <seealso cref="TemplateParser.SaveTemplate"/>
        /// <param name="newStyles">Styles to store.</param>
        public void SaveStyles(StyleContent newStyles)
        {
            if (this._saveStyles(newStyles))
                this.SaveTemplate();
            else MessageBox.Show("Could not find style element.");
        }
        /// <summary>
        /// Attemts to store the code in the selected template. To be able to save, this template must not be empty.
        /// </summary>
        /// <seealso cref="TemplateParser._path"/>
        /// <seealso cref="TemplateParser.SaveTemplate"/>
        /// <param name="newCode">HTML code to store.</param>
        public void SaveCode(CodeContent newCode)
        {
            if (this._saveCode(newCode))
                this.SaveTemplate();
            else MessageBox.Show("Could not find script element.");
        }

        /// <summary>
        /// Bulk content saving. Saves all newContents to the currently-selected template, then saves it immediatly.
        /// </summary>
        /// <seealso cref="TemplateParser.SaveTemplate"/>
        /// <param name="layout"></param>
        /// <param name="styles"></param>
        /// <param name="html"></param>
        /// <param name="code"></param>
        public void SaveAll(LayoutContent layout, HtmlContent html, StyleContent styles, CodeContent code, string path = null)
        {
            // Each section is replaced only if its element exists. Missing sections are skipped
            // without a message, and the file is still written.
            _saveLayout(layout);
            _saveHtml(html);
            _saveStyles(styles);
            _saveCode(code);
            if (path == null)
                this.SaveTemplate();
            else
                this.SaveTemplate(path);
        }
        #endregion // setters for newContents

        private bool _saveLayout(LayoutContent newLayout)
        {
            var node = this._doc.DocumentNode.SelectSingleNode(LAYOUT_PATH);
            if (node != null)
            {
                node.RemoveAllChildren();
                // The new content is stored as a text node, not parsed. It is written out exactly
                // as given, and a new parse is needed to select nodes inside it.
                node.AppendChild(_doc.CreateTextNode(newLayout.ToString()));
                return true;
            }
            return false;
        }
        private bool _saveHtml(HtmlContent newHtml)
        {
            var node = this._doc.DocumentNode.SelectSingleNode(HTML_PATH);
            if (node != null)
            {
                node.RemoveAllChildren();
                node.AppendChild(_doc.CreateTextNode(newHtml.ToString()));
                return true;
            }
            return false;
        }
        private bool _saveStyles(StyleContent newStyles)
        {
            var node = this._doc.DocumentNode.SelectSingleNode(STYLE_PATH);
            if (node != null)
            {
                node.RemoveAllChildren();
                node.AppendChild(_doc.CreateTextNode(newStyles.ToString()));
                return true;
            }
            return false;
        }
        private bool _saveCode(CodeContent newCode)
        {
            var node = this._doc.DocumentNode.SelectSingleNode(SCRIPT_PATH);
            if (node != null)
            {
                node.RemoveAllChildren();
                node.AppendChild(_doc.CreateTextNode(newCode.ToString()));
                return true;
            }
            return false;
        }
        /// <summary>
        /// FileMode.Create truncates an existing file. The default "" makes FileStream throw
        /// ArgumentException, which none of these catch blocks handle.
        /// </summary>
        private void SaveTemplate(string savePath = "")
        {
            try
            {
                using (FileStream fs = new FileStream(savePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
                {
                    try
                    {
                        _doc.Save(fs);
                    }
                    catch
                    {
                        MessageBox.Show("Could not save template.");
                    }
                    finally
                    {
                        fs.Close();
                    }
                }
            }
            catch (UnauthorizedAccessException x)
            {
                MessageBox.Show(x.Message);
            }
            catch (FileNotFoundException x)
            {
                MessageBox.Show(x.Message);
            }
            catch (IOException x)
            {
                MessageBox.Show(x.Message);
            }
        }
        private void SaveTemplate()
        {
            SaveTemplate(this._path);
        }

        /// <summary>
        /// Reports failure by throwing, naming the first missing section. It returns true or throws
        /// and never returns false.
        /// </summary>
        private bool Validate()
        {
            if (this._doc.DocumentNode.SelectSingleNode(HTML_PATH) == null)
            {
                throw new Exception("HTML document contains no viewer element.");
            }
            if (this._doc.DocumentNode.SelectSingleNode(STYLE_PATH) == null)
            {
                throw new Exception("HTML document contains no style element.");
            }
            if (this._doc.DocumentNode.SelectSingleNode(SCRIPT_PATH) == null)
            {
                throw new Exception("HTML document contains no script element.");
            }
            if (this._doc.DocumentNode.SelectSingleNode(LAYOUT_PATH) == null)
            {
                throw new Exception("HTML document does not contain an element for the Storyboard Definition information.");
            }
            return true;
        }
    }

    public class LayoutContent : ITemplateContent
    {
        protected string _content = "";
        public LayoutContent(string content)
        {
            this._content = content;
        }
        public override string ToString()
        {
            return this._content;
        }
    }

    public class HtmlContent : ITemplateContent
    {
        protected string _content = "";
        public HtmlContent(string content)
        {
            this._content = content;
        }

        public override string ToString()
        {
            return this._content;
        }
    }

    public class StyleContent : ITemplateContent
    {
        protected string _content = "";
        public StyleContent(string content)
        {
            this._content = content;
        }

        public override string ToString()
        {
            return this._content;
        }
    }
}
