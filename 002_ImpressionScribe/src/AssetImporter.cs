using FontAwesome.WPF;
using HtmlAgilityPack;
using static ImpressionScribe.Components;
using ImpressionScribe.Dialogs;
using Impression.Components;
using Impression.DB;
using Impression.Editors.DataEditors;
using Impression.Persistence;
using Microsoft.Win32;
using Newtonsoft.Json;
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using Impression.Editors.MapEditors;
using Xceed.Wpf.Toolkit;
using System.Security.Cryptography;
using MessageBox = System.Windows.MessageBox;

namespace ImpressionScribe
{
    class AssetImporter
    {
        static string _lastAssetImportPath = string.Empty;
        static string _lastTemplateImportPath = string.Empty;

        /// <summary>
        /// Shows a message and returns false when the user does not have administrator rights. A
        /// null Database also counts as no rights. Errors while checking are reported and treated
        /// as denial.
        /// </summary>
        internal static bool RequireTemplateAdministrator()
        {
            try
            {
                if (StateData.Database?.HasAccessRights(DatabaseAccessRights.Administrator) == true)
                {
                    return true;
                }

                MessageBox.Show(
                    "Administrator access to the current project is required to import or edit storyboard templates.",
                    "Storyboard Templates",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information);
                return false;
            }
            catch (Exception exception)
            {
                DatabaseFailure.Report("verify template administrator access", exception);
                return false;
            }
        }

        /// <summary>
        /// Called from the UI to import a new template into the current project.
        /// </summary>
        public static bool ImportStoryboardTemplate()
        {
            try
            {
                if (!RequireTemplateAdministrator())
                {
                    return false;
                }

                // This runs after the rights check. A null Database has already failed that check,
                // so this return is silent.
                if (StateData.Database == null)
                {
                    return false;
                }

                // Load templates.
                IPersistedPropertiesCollection ppc = StateData.Database.Course.GetProjectProperties().GetPPC("sbLayouts", new PersistedPropertiesCollection("properties"));

                // Open file dialog to import a new template.
                String file = BrowseForTemplate();
                if (string.IsNullOrEmpty(file))
                {
                    return false;
                }

                if (ImportStoryboardTemplate(file)==false)
                {
                    return false;
                }

                return true;
            }
            catch (Exception exception)
            {
                DatabaseFailure.Report("read the project for template import", exception);
                return false;
            }

            
        }

        /// <summary>
        /// The order here is: check rights, resolve filename and title clashes, validate, remove
        /// replaced entries, save the file, then register the type and template. Each step returns
        /// false on failure, with no rollback of earlier steps.
        /// </summary>
        public static bool ImportStoryboardTemplate(String file, bool overwrite = false )
        {
            if (!RequireTemplateAdministrator())
            {
                return false;
            }

            string projectStoryboardsSpec = ProjectProperties.General.GetString("StoryboardTypes", "");
            string fileName = Path.GetFileName(file);
            // This runs before doc.Load so the parser settings apply to both the new file and the
            // existing file.
            TemplateParser.ConfigureHtmlAgilityPackForTemplates();

            // use html agility pack to get title name
            HtmlDocument doc = new HtmlDocument();
            doc.OptionFixNestedTags = true;
            doc.OptionWriteEmptyNodes = true;
            doc.OptionOutputOriginalCase = true;
            try
            {
                doc.Load(file);
            }
            catch(Exception e)
            {
                MessageBox.Show($"File load failure.\n\nFile: {file}\n\nError: {e.Message}", "Load Error", MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
            
            string oldTemplateTitle = TemplateParser._getTitle(doc);
            HtmlNode def = doc.DocumentNode.SelectSingleNode("//storyboard-definition");
            string titleToRemove = null;

            // Does a file with that name already exist in templates folder?
            // Can't use ProjectProperties.Templates.GetString(newName,"") here because it requires the
            // full name of the tempate. We need to look at only the file name (which should already be unique)
            string projectTemplateFileName = $"{Path.Combine(ProjectProperties.TemplatesFolder, Path.GetFileNameWithoutExtension(fileName))}.html";
            string projectTemplateFileNameOnly = Path.GetFileName(projectTemplateFileName);
            if (!String.IsNullOrEmpty(ProjectProperties.TemplatesFolder) && Directory.Exists(ProjectProperties.TemplatesFolder))
            {
                if (File.Exists(projectTemplateFileName))
                {
                    // When overwrite is true, the prompt is skipped and the title-conflict checks
                    // below still run.
                    if (overwrite==false && MessageBox.Show($"A storboard template with filename: {fileName} already exists.  If you choose to proceed, this file will be overwritten\n\n Do you wish to proceed?", "Overwrite file", MessageBoxButton.OKCancel, MessageBoxImage.Warning) == MessageBoxResult.Cancel)
                    {
                        return false;
                    }
                    else
                    {
                        // We're going to overwrite this file, so we need to make sure there are no conflicts with storyboard types in the project.
                        HtmlDocument existingDoc = new HtmlDocument();
                        // This Load has no try/catch. A read failure on the existing file throws
                        // out of this method, and the parameterless overload's catch reports it as
                        // a database failure.
                        existingDoc.Load(projectTemplateFileName);
                        string existingTitle = TemplateParser._getTitle(existingDoc);
                        // The text compared here is what TemplateParser._getTitle gives back when
                        // a document has no usable title. For a file like that, nothing is removed
                        // from the project.
                        if (existingTitle != "Title is missing or Empty")
                        {
                            // Titles are compared without regard to case. StoryboardTypes is also
                            // searched in lower case in GetNewTemplateName.
                            if (existingTitle.ToLower() != oldTemplateTitle.ToLower())
                            {
                                // There is an existing title in the file we're overwriting 
                                // and it doesn't match the title we're reading from the new file
                                // so we need to know if they want to replace it.
                                MessageBoxResult res = Xceed.Wpf.Toolkit.MessageBox.Show($"The imported storyboard title does not match the file it is overwriting.\n\nTemplate being overwritten: {existingTitle}\nTemplate being imported: {oldTemplateTitle}\n\nWould you like to remove storyboard type: {existingTitle} from this project?", "Import Status", MessageBoxButton.YesNoCancel, MessageBoxImage.Warning);
                                if (res == MessageBoxResult.Cancel)
                                {
                                    return false;
                                }
                                else
                                {
                                    if (res == MessageBoxResult.Yes)
                                    {
                                        // "No" keeps the old storyboard type in the project while
                                        // its file is still overwritten.
                                        titleToRemove = existingTitle;
                                    }
                                    else
                                    {
                                        titleToRemove = null;
                                    }
                                }
                            }
                            else
                            {
                                // We are overwriting a file with the same title, so we need to remove 
                                // the type and assets from the project before we try to add a new one
                                titleToRemove = oldTemplateTitle;
                            }
                        }

                    }
                }
            }
            else
            {
                MessageBox.Show("The template folder for the project is not set or the path is invalid.  Please set the template folder path in Project Settings and try again.", "Import Error", MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
         
            // Check to see if the markup is correct in the new file.
            List<MarkupErrors> errors = ValidateTemplate(doc);
            if (errors.Count > 0)
            {
                StringBuilder sb = new StringBuilder();
                foreach(MarkupErrors err in errors)
                {
                    sb.AppendLine("   •  " + err.ErrorReason);
                }
                MessageBox.Show($"The Storyboard template you are trying to import failed validation.\n\nReasons:\n{sb.ToString()}", "Validation Error", MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }

            // Remove the storyboard type we are replacing in the project, if that's what we want.
            if (titleToRemove != null)
            {
                // Removal only runs after validation has passed, so a template that fails
                // validation never takes an existing storyboard type out of the project. If either
                // removal fails, the import stops before any file is written.
                if (!ProjectProperties.RemoveStoryboardType(titleToRemove))
                {
                    return false;
                }
                if (!ProjectProperties.RemoveTemplate(titleToRemove))
                {
                    return false;
                }
            }

            // Need to make sure this title does not match an existing title in the project since titles
            // with spaces & special characters are used as keys in the app properites collection, we can't allow 
            // duplicates. Titles are allowed to be the same if they are the same file or different versions of the same file.

            string title = GetNewTemplateName(oldTemplateTitle.Trim());

            // Null is checked as well as whitespace because GetNewTemplateName returns null when
            // the user cancels the rename dialog.
            if (string.IsNullOrWhiteSpace(title) || title == null)
            {
                return false;
            }
            else
            {
                // Update the title in the template with the new title if changed
                TemplateParser._setTitle(doc, title);
            }

            string titleForConsole = TemplateParser._getTitle(doc);

            // Copy template file from import location to the project templates folder
            try
            {

                // Write the new templates file.  We re-load this from file tos et the new title in the file.
                // Also remove the definition element we use to pass it in to the parser if it exists.
                HtmlDocument newDoc = new HtmlDocument();
                newDoc.OptionWriteEmptyNodes = true;
                newDoc.OptionOutputOriginalCase = true;
                // The source file is loaded again instead of saving doc. doc is only used for
                // validation and title lookup, and def keeps pointing into doc, so the definition
                // JSON is still read from it after this copy is saved.
                newDoc.Load(file);

                string oldTitleT = TemplateParser._getTitle(newDoc);

                // The title read back from doc after _setTitle is written, so the saved file and
                // the project entries all use the same key.
                TemplateParser._setTitle(newDoc, titleForConsole);

                // The storyboard-definition element only carries data for the parser. It is taken
                // out of the saved copy, and its content is stored in the project through
                // AddTemplate instead.
                HtmlNode sbdef = newDoc.DocumentNode?.SelectSingleNode("//storyboard-definition");
                if (sbdef != null)
                {
                    sbdef.Remove();
                }

                newDoc.Save(projectTemplateFileName);

            }
            catch (Exception e)
            {
                MessageBox.Show($"Could not create html template file in: {ProjectProperties.TemplatesFolder}\\n\nError: {e.Message}", "Import Error", MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }

            // Add the new template if the other steps complete okay. 
            if (!ProjectProperties.AddStoryboardType(titleForConsole))
            {
                return false;
            }

            // Add the layout/storyboard definition JSON
            // Removed tabs and newlines that get copied from template parser when creating the definition.
            string def_json = Regex.Replace(def.InnerHtml, @"\t|\n|\r", "");

            // Minimize the number of bytes used to store this data in the project by removing formatting.
            // Fallback to what was added above if the save operation fails.  It's not critical data.
            try
            {
                // If the definition is not well-formed XML, it is kept with its spacing rather
                // than failing the import.
                def_json = XElement.Parse(def_json).ToString(SaveOptions.DisableFormatting);
            }
            catch(Exception e)
            {
                Console.WriteLine("Could not parse XML element.  Data will be saved with some formatting.\n\nError: " + e.Message);
            }

            // Only the file name is stored, not the full path, so the entry stays valid if the
            // templates folder is moved.
            if (!ProjectProperties.AddTemplate(titleForConsole, def_json, projectTemplateFileNameOnly))
            {
                return false;
            }

            // Now make sure layouts manager has this as a usable layout.

            LayoutManager.AddLayout(new LayoutDefinition(titleForConsole, def_json, projectTemplateFileNameOnly));

            return true;
        }
     
        /// <summary>
        /// Throws if there is no database or the media path resolves to empty. Errors from the
        /// dialog or the copy are rethrown with only the message, so the stack trace and exception
        /// type are lost.
        /// </summary>
        public static void ImportAssets()
        {
            _lastAssetImportPath = Properties.Settings.Default.LastAssetFolder;
            if(StateData.Database == null)
            {
                throw new Exception("Database not found.");
            }

            string mediaPath = ProjectProperties.Media.GetString("MediaPath", String.Empty);

            Detokenizer detokenizer = new Detokenizer(StateData.Database);
            // MediaPath may hold tokens. It has to be resolved against the current database before
            // it can be used as a folder.
            string destinationPath = detokenizer.DetokenizePath(mediaPath);


            if (String.IsNullOrWhiteSpace(destinationPath))
            {
                throw new Exception("Media path is not set.");
            }

 

            try
            {
                string filters = "All files (*.*)|*.*| Graphic files (*.gif,*.png,*.jpg,*.jpeg)|*.gif;*.png;*.jpg*;*.jpeg |Video files (*.mp4,*.webm)|*.mp4;*.webm|Audio files (*.mp3,*.ogg)|*.mp3;*.ogg|3D files (*.glb,*.glbt,*.fbx)|*.glb;*.glbt;*.fbx|package formats (*.zip,*.oam)|*.zip;*.oam|Misc formats (*.pdf,*.xml,*.vtt,*.json)|*.pdf;*.xml;*.vtt;*.json|All files (*.*)|*.*";

                OpenFileDialog fd = new OpenFileDialog() { InitialDirectory = GetPath(ImportTypes.Asset), Filter = filters, Multiselect = true, CheckFileExists = true };

                if (fd.ShowDialog() == true)
                {
                    // FileNames has at least one entry here because ShowDialog returned true.
                    Properties.Settings.Default.LastAssetFolder = Path.GetDirectoryName(fd.FileNames[0]);
                    Properties.Settings.Default.Save();

                    String[] files = fd.FileNames;
                    _lastAssetImportPath = Path.GetDirectoryName(files[0]);
                    Dictionary<string, string> filesToCopy = new Dictionary<string, string>();


                    foreach (string file in files)
                    {
                        // Files keep their own names. Two picked files with the same name would
                        // make Dictionary.Add throw.
                        string destinationFile = Path.Combine(destinationPath, Path.GetFileName(file));

                        filesToCopy.Add(file, destinationFile);

                    }

                    FileCopier copier = new FileCopier(filesToCopy);
                    copier.ShowDialog();
                }
            }
            catch (Exception e)
            {
                throw new Exception(e.Message);
            }
        }
        private static string BrowseForTemplate()
        {
            string file = string.Empty;

            try
            {
                OpenFileDialog fd = new OpenFileDialog() { InitialDirectory = GetPath(ImportTypes.Template), DefaultExt = ".template", Filter = "Template Files (*.template)|*.template" };
                if(fd.ShowDialog() == true)
                {
                    file = fd.FileName;
                    SavePath(file, ImportTypes.Template);
                }
            }
            catch (Exception e)
            {
                MessageBox.Show($"There was a problem selecting the file.\n\nError: {e.Message}", "Browse Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }

            return file;
        }
        /// <summary>
        /// Collects every problem instead of stopping at the first one, so the user sees all the
        /// reasons at once. An empty list means the template passed. An exception while checking
        /// becomes one PARSE.ERROR entry.
        /// </summary>
        private static List<MarkupErrors> ValidateTemplate(HtmlDocument document)
        {

            List<MarkupErrors> errors = new List<MarkupErrors>();

            try
            {
                // Add the Html Agility Pack markup errors
                foreach (HtmlParseError parseError in document.ParseErrors)
                {
                    errors.Add(new MarkupErrors() { ErrorCode = parseError.Code.ToString(), ErrorReason = parseError.Reason });
                }

                // Look for the viewer div
                HtmlNode viewer = document.DocumentNode.SelectSingleNode("//div[@id='viewer']");
                if(viewer == null)
                {
                    errors.Add(new MarkupErrors() { ErrorCode = "NO.HTML", ErrorReason = "Element <div id=\"viewer\"></div> was not found." });
                }

                // Look for the scripts
                HtmlNode scripts = document.DocumentNode.SelectSingleNode("//script");
                if(scripts == null)
                {
                    errors.Add(new MarkupErrors() { ErrorCode = "NO.SCRIPT", ErrorReason = "Element <script>  was not found." });
                }

                // Look for the style element
                HtmlNode styles = document.DocumentNode.SelectSingleNode("//style");
                if (styles == null)
                {
                    errors.Add(new MarkupErrors() { ErrorCode = "NO.STYLE", ErrorReason = "Element <style>  was not found." });
                }

                // Look for the storyboard definition
                HtmlNode sbdef = document.DocumentNode.SelectSingleNode("//storyboard-definition");
                if (sbdef == null)
                {
                    errors.Add(new MarkupErrors() { ErrorCode = "NO.STORYBOARD_DEFINITION", ErrorReason = "Element <storyboard-definition>  was not found." });
                }
                else
                {
                    // The layout is only looked for when a storyboard-definition element exists,
                    // so a missing definition is reported once.
                    HtmlNode layout = document.DocumentNode.SelectSingleNode("//storyboard-definition/layout");
                    if(layout == null)
                    {
                        errors.Add(new MarkupErrors() { ErrorCode = "NO.LAYOUT", ErrorReason = "Element <Layout> not found in <storyboard-definition> element." });
                    }
                }


                // Look for the title definition
                if (TemplateParser._getTitle(document) == "Title is missing or Empty")
                {
                    errors.Add(new MarkupErrors() { ErrorCode = "NO.TITLE", ErrorReason = "Template meta tag <meta name=\"template-title\" content=\"[STORYBOARD_TITLE]\"> was not found" });
                }
            }
            catch(Exception ex)
            {
                errors.Add(new MarkupErrors() { ErrorCode = "PARSE.ERROR", ErrorReason = ex.Message });
            }
   

            return errors;
        }
        /// <summary>
        /// Picks the folder the open dialog starts in. It falls back to the common pictures folder
        /// if the remembered folder no longer exists or any lookup throws.
        /// </summary>
        private static string GetPath(ImportTypes importType)
        {
            string path = string.Empty;

            try
            {
                switch (importType)
                {
                    case ImportTypes.Template:

                        if (_lastTemplateImportPath != string.Empty)
                        {

                            // _lastTemplateImportPath holds a file path stored by SavePath, so the
                            // folder is taken from it.
                            path = Path.GetDirectoryName(_lastTemplateImportPath);
                        }

                        if (Directory.Exists(path))
                        {
                            return path;
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(SystemDefaults.SYSTEM_TEMPLATE_FOLDER))
                            {
                                return SystemDefaults.SYSTEM_TEMPLATE_FOLDER;
                            }
                            else
                            {
                                return @"C:\";
                            }
                        }

                    default:
                        if (string.IsNullOrWhiteSpace(_lastAssetImportPath))
                        {
                            return Environment.GetFolderPath(Environment.SpecialFolder.CommonPictures);
                        }
                        else
                        {
                            if (Directory.Exists(_lastAssetImportPath))
                            {
                                return _lastAssetImportPath;
                            }
                            else
                            {
                                return Environment.GetFolderPath(Environment.SpecialFolder.CommonPictures);
                            }
                        }
                }
            }
            catch
            {
                return Environment.GetFolderPath(Environment.SpecialFolder.CommonPictures);
            }
        }
        private static void SavePath(string path, ImportTypes importType)
        {
            switch (importType)
            {

                case ImportTypes.Template:
                    _lastTemplateImportPath = path;
                    break;
                default:
                    _lastAssetImportPath = path;
                    break;
            }
        }
        /// <summary>
        /// Returns a title that is safe to use as a project key, or null if the user cancels. The
        /// method calls itself on each entry in the dialog until the title is accepted or the user
        /// cancels.
        /// </summary>
        private static string GetNewTemplateName(string currentTitle)
        {
            if (IsValidTitle(currentTitle))
            {
                // If it's not a duplicate title, allow it to be imported even if there is a template with that name on the machine.
                // Remember that it will use the new template even if it isn't the template it's being compared to. This is okay
                // because it should never be imported over itself (i.e. If you try to import the same file twice, it should realize
                // the title and filename are the same and complain that they are already in the project.)
                List<string> existingTypes = new List<string>(ProjectProperties.General.GetString("StoryboardTypes", "").ToLower().Trim(';').Split(';'));
                if (!existingTypes.Contains(currentTitle.ToLower()))
                {
                    return currentTitle;
                }
                else
                {
                    // It may not be a duplicate then.  We need to make sure we don't already have a title with this name in the project.
                    if (ProjectProperties.Templates.GetPPC(currentTitle) == null)
                    {
                        return currentTitle;
                    }
                }
            }
            else
            {
                MessageBox.Show($"The title of this storyboard is not valid.  Please enter a valid title.", "Import Status", MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }

            string t = string.Empty;

            // The dialog says the title already exists even when it was rejected for being
            // invalid.
            SingleFieldDialog d = new SingleFieldDialog("Change Title",$"This project already contains a storyboard titled \"{currentTitle}\".  Enter a new title or select Cancel to stop the import.", "") { Height = 180 };
            d.ShowDialog();

            if (d.DialogResult == true)
            {
                return GetNewTemplateName(d.Entry);
            }
            else
            {
                MessageBox.Show("Import canceled.", "Import Status", MessageBoxButton.OK);
                t = null;
            }

            return t;
        }
        /// <summary>
        /// Titles are rejected when they are empty, whitespace, or contain '&lt;' or '&gt;'.
        /// </summary>
        private static bool IsValidTitle(string title)
        {
            // Check for '<' or '>'.  I'm thinking that in the future we may not want to exclude spaces or special chars
            if (string.IsNullOrEmpty(title) || string.IsNullOrWhiteSpace(title))
            {
                return false;
            }

            if (title.Contains("<") || title.Contains(">"))
            {
                return false;
            }

            return true;
        }
        /// <summary>
        /// Returns an upper-case hexadecimal MD5 of the file's contents without dashes, or an empty
        /// string if the file does not exist.
        /// </summary>
        private static string MD5Checksum(string s)
        {
            if (!File.Exists(s))
                return "";
            using (var md5 = MD5.Create())
            {
                using (var stream = File.OpenRead(s))
                {
                    return BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", String.Empty);
                }
            }
        }
        public class MarkupErrors
        {
            public String ErrorCode { get; set; }
            public String ErrorReason { get; set; }
        }
        private enum ImportTypes
        {
            Asset,          // Any type of asset to be imported in the specified or default media path
            Template,       // A storyboard template (i.e. a file with the *.template extension
            Other           // Any type to be imported in a user defined (later than this version) folder
        };
    }
}
