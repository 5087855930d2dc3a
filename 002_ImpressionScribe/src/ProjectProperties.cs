/*
 * Keeps the open project's settings tree in a static cache and gives typed access to its sections:
 * templates, canvas, classification, export, general, media and sbGeneral. Reads go through
 * GetProjectProperties, which returns an empty collection when no database is open. Edits to
 * templates and storyboard types follow the same pattern: clone the current tree, change the
 * clone, persist it with SaveToCourse, and install it through SetCollection only if the save
 * succeeds. If the save fails, the cache keeps its old contents. Storyboard types are held as one
 * semicolon-separated string. StoryboardList resolves that string into named categories, and
 * ReadFromFile and ExportToFile move the whole tree to and from XML files chosen in file dialogs.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Windows;
using System.Xml;
using System.Text;
using Microsoft.Win32;
using Impression.Persistence;
using Impression.Components;
using Impression.Editors.DataEditors;
using ImpressionScribe.Dialogs;

namespace ImpressionScribe
{
	class ProjectProperties
	{
		protected static string _lastImportPath = string.Empty;
		/// <summary>
		/// ExportToFile remembers the last export folder and file name here to preset the next save
		/// dialog; being static, they last only for the life of the process.
		/// </summary>
		protected static string _lastExportPath = string.Empty;
		protected static string _lastExportFilename = string.Empty;
		/// <summary>
		/// Null until SetCollection or SetCollectionSilently runs; until then, reads fall back to
		/// StateData.ProjectProps.
		/// </summary>
		protected static PersistedPropertiesCollection _projectProperties = null;


		public static event EventHandler ProjectPropertiesReady;
		public static event EventHandler StoryboardTypesChanged;
		public static event LessonChangedEventHandler LessonChanged;
		
		/// <summary>
		/// Raises StoryboardTypesChanged first and ProjectPropertiesReady second, both with a null
		/// sender.
		/// </summary>
		public static void Ready()
		{
			StoryboardTypesChanged(null, EventArgs.Empty);
			ProjectPropertiesReady(null, EventArgs.Empty);
		}

		/// <summary>
		/// Updates the Project Settings after they were saved in the database.
		/// </summary>
		public static void Update()
		{
			// Reloads only when a database is open and passes Validate(true); any exception goes
			// to DatabaseFailure.Report instead of propagating, and the previous cache then stays
			// as it was.
			try
			{
				if (StateData.Database != null)
				{
					if (StateData.Database.Validate(true))
					{
						ProjectProperties.SetCollection(StateData.Database.Course.GetProjectProperties());
					}
				}
			}
			catch (Exception x)
			{
				DatabaseFailure.Report("refresh the project settings", x, true);
			}
		}

		/// <summary>
		/// Updates the Project Settings and passes them on to StateData.
		/// To be used when a user has set theProject Settings in code.
		/// </summary>
		/// <param name="ppc"></param>
		public static void SetCollection(PersistedPropertiesCollection ppc)
        {
			// The cache and StateData are pointed at the same collection object, so an edit made
			// through either one is seen by the other.
			_projectProperties = ppc;
			StateData.ProjectProps = _projectProperties;
        }

		/// <summary>
		/// Updates the Project Settings silently, without passing them on to StateData.
		/// To be used when a the Project Settings come from the database.
		/// </summary>
		/// <param name="ppc"></param>
		public static void SetCollectionSilently(PersistedPropertiesCollection ppc)
        {
			// StateData.ProjectProps keeps its old value, but GetProjectProperties reads this
			// cache first, so reads in this class see the new collection.
			_projectProperties = ppc;			
        }

		public static PersistedPropertiesCollection GetCollection()
		{
			return GetProjectProperties();
		}

		static public PersistedPropertiesCollection Templates
		{
			get
			{
				// With no open database, a detached empty collection is returned; edits to it are
				// not kept anywhere.
				if (StateData.Database == null)
				{
					return new PersistedPropertiesCollection("templates");
				}

				// A missing templates section is added to the cached tree itself, not to a clone,
				// and saved at once, so the first read of Templates can write to the course.
				PersistedPropertiesCollection ppc = GetProjectProperties();
				if (!ppc.Contains("templates"))
				{
					ppc.SetPPC("templates", new PersistedPropertiesCollection("templates"));
					SaveToCourse(ppc);
				}
				
				return ppc.GetPPC("templates", new PersistedPropertiesCollection("properties"));
			}
		}

		static public PersistedPropertiesCollection Canvas
		{
			get
			{
				if (StateData.Database == null)
				{
					return new PersistedPropertiesCollection("canvas");
				}

				PersistedPropertiesCollection ppc = GetProjectProperties();
				if (!ppc.Contains("canvas"))
				{
					ppc.SetPPC("canvas", new PersistedPropertiesCollection("canvas"));
					SaveToCourse(ppc);
				}

				return ppc.GetPPC("canvas", new PersistedPropertiesCollection("properties"));
			}
		}

		static public PersistedPropertiesCollection Classification
		{
			// Unlike Templates and Canvas, this section and the ones below are never created or
			// saved when missing; the lookup is given a fresh collection as its default.
			get	{ return GetProjectProperties().GetPPC("classification", new PersistedPropertiesCollection("properties")); }
		}

		static public PersistedPropertiesCollection Export
		{
			get { return GetProjectProperties().GetPPC("export", new PersistedPropertiesCollection("properties")); }
		}

		static public PersistedPropertiesCollection General
		{
			get { return GetProjectProperties().GetPPC("general", new PersistedPropertiesCollection("properties")); }
		}

		static public PersistedPropertiesCollection Media
		{
			get { return GetProjectProperties().GetPPC("media", new PersistedPropertiesCollection("properties")); }
		}

		static public PersistedPropertiesCollection SbGeneral
		{
			get { return GetProjectProperties().GetPPC("sbGeneral", new PersistedPropertiesCollection("properties")); }
		}

		static public string StoryboardTypes
		{
			// "Container" is prepended whenever the stored text lacks it, checked as a
			// case-insensitive substring. For example, stored "Quiz;Video;" reads as
			// "Container;Quiz;Video;", and an empty stored value reads as "Container;".
			get
			{
				if (StateData.Database != null)
				{
					string result = General.GetString("StoryboardTypes", "");

					if (result.IndexOf("Container", StringComparison.OrdinalIgnoreCase) < 0)
					{
						result = "Container;" + result;
					}

					return result;
				}
				return "";
			}
			set
			{
				if (StateData.Database != null)
				{
					// Works on a clone, so the cached tree is untouched unless SaveToCourse
					// succeeds; only then is the clone installed and handed to StateData.
					PersistedPropertiesCollection ppc = (PersistedPropertiesCollection)GetCollection().Clone();
					ppc.GetPPC("General", new PersistedPropertiesCollection("properties")).SetString("StoryboardTypes", value);

					if (SaveToCourse(ppc))
					{
						ProjectProperties.SetCollection(ppc);
						
					}
				}
			}
		}

		static public string TemplatesFolder
		{
			get
			{
				if (StateData.Database != null)
				{
					// The stored TemplatePath, or an empty string if unset, is passed through a
					// Detokenizer bound to the open database before it is returned.
					Detokenizer d = new Detokenizer(StateData.Database);
					return d.DetokenizePath(General.GetString("TemplatePath", ""));
				}
				return "";
			}
		}

		static public PersistedPropertiesCollection GetTemplate(string name)
		{
			// Null is passed as the lookup default, so callers should expect null for an unknown
			// template name.
			return Templates.GetPPC(name, null);
		}

		static public bool AddTemplate(string name, string layout, string fileName = null)
		{
			if (StateData.Database == null)
			{
				return false;
			}
			// The Templates section is fetched from the clone, or newly made, and set back, so it
			// exists in the clone even if it was absent before.
			var ppc = (PersistedPropertiesCollection)GetCollection().Clone();
			var templates = ppc.GetPPC("Templates", new PersistedPropertiesCollection("Templates"));
			ppc.SetPPC("Templates", templates);
			var template = new PersistedPropertiesCollection(name);

			try
			{
				// The File entry is written only when a file name is given; the Layout entry is
				// written in every case.
				if (fileName != null)
					template.SetString("File", fileName);

				template.SetString("Layout", layout);
				templates.SetPPC(name, template);

				if (!SaveToCourse(ppc))
				{
					return false;
				}

				// if we don't wait for the database to save, then the presaved database may be saved before this point, and we would lose the new template
				ProjectProperties.SetCollection(ppc);
				return true;
			}
			catch (Exception x)
			{
				// Errors here are only written to the console and reported as false, with no
				// message box, unlike RemoveTemplate.
				Console.Write(x.ToString());
				return false;
			}
		}

		static public bool RemoveTemplate(string TemplateTitle)
		{
			if (StateData.Database == null)
			{
				return false;
			}

			try
			{
				// Same clone, save and install sequence as AddTemplate; a failed save returns
				// false and leaves the cache unchanged.
				PersistedPropertiesCollection ppc = (PersistedPropertiesCollection)GetCollection().Clone();
				ppc.GetPPC("Templates", new PersistedPropertiesCollection("Templates")).Remove(TemplateTitle);

				if (!SaveToCourse(ppc))
				{
					return false;
				}

				ProjectProperties.SetCollection(ppc);
			}
			catch (Exception e)
			{
				MessageBox.Show("Could not remove the following storyboard template from the project: " + TemplateTitle + "\n\nError: " + e.Message);
				return false;
			}

			return true;
		}

		public static bool AddStoryboardType(string sbTypeName)
		{
			if (StateData.Database == null)
			{
				return false;
			}
			
			// For example, "Container;Quiz;" trims to "Container;Quiz", giving the list
			// {Container, Quiz}; adding "Video" writes "Container;Quiz;Video;". A name already
			// present in any letter case writes nothing and still returns true.
			string sbTypes = StoryboardTypes.Trim(';');
			List<string> sbTypesList = new List<string>(sbTypes.Split(';'));

			if (!sbTypesList.Contains(sbTypeName, StringComparer.OrdinalIgnoreCase))
			{
				StoryboardTypes = sbTypes + ";" + sbTypeName + ";";
				
				// The getter is read again after the write; if the new name is missing, the save
				// did not take effect, and false is returned without raising the event.
				if (!StoryboardTypes.Split(';').Contains(sbTypeName, StringComparer.OrdinalIgnoreCase))
				{
					return false;
				}

				StoryboardTypesChanged(null, EventArgs.Empty);
			}
			return true;
		}

		static public bool RemoveStoryboardType(string sbTypeName)
		{
			if (StateData.Database == null)
			{
				return false;
			}

			if (sbTypeName == null)
			{
				return false;
			}

			// For example, "Container;Quiz;Video;" becomes {Container, Quiz, Video}; removing
			// "Quiz" writes "Container;Video" with no trailing separator.
			List<string> types = new List<string>(StoryboardTypes.Trim(';').Split(';'));
			
			if (types.Contains(sbTypeName, StringComparer.OrdinalIgnoreCase))
			{
				types.Remove(sbTypeName);
				StoryboardTypes = String.Join(";", types.ToArray());
				
				// Because the getter adds "Container" back when it is absent, removing "Container"
				// is detected again here and returns false, as does a failed save.
				if (StoryboardTypes.Split(';').Contains(sbTypeName, StringComparer.OrdinalIgnoreCase))
				{
					return false;
				}

				StoryboardTypesChanged(null, EventArgs.Empty);

				return true;
			}
			return false;
		}

		/// <summary>
		/// Matches each storyboard to its StoryboardList entry by lower-cased type name; types with
		/// no entry are skipped.
		/// </summary>
		public static void ResolveCategories(Lesson lesson)
		{
			if (lesson == null)
			{
				return;
			}

			StoryboardCollection sbc = lesson.Storyboards;
			bool changeCategories = false, askedUser = false;

			foreach (Storyboard sb in sbc)
			{
				try
				{
					var currentCategory = sb.Category;
					var ppc = ProjectProperties.Templates.GetPPC(sb.SBType, new PersistedPropertiesCollection("properties"));
					
					// Assume LayoutManager is being used here. Using LayoutManager.GetDefinitionOf() causes a 3-second delay, so let's avoid that.
					var ourLayoutDefinition = ProjectProperties.StoryboardList.FirstOrDefault(x => x.Name.ToLower() == sb.SBType.ToLower());

					if (ourLayoutDefinition == null)
						continue;

					// The user is asked at most once per call, and that one yes or no answer
					// applies to every later mismatch in the same lesson.
					if (ourLayoutDefinition.Category != currentCategory)
					{
						// set the flags so the user only has to confirm once
						if (!askedUser)
						{
							changeCategories = ((MessageBox.Show(
									"Some Storybord Categories do not match the project settings.  Do you want to change these categories to match to categories in the project's settings?",
									"Category Mismatch",
									MessageBoxButton.YesNo,
									MessageBoxImage.Question))
								== MessageBoxResult.Yes);
							askedUser = true;
						}

						// change categories if user clicked yes
						if (changeCategories)
						{
							sb.Category = ourLayoutDefinition.Category;
						}
					}
				}
				catch (Exception e)
				{
					// An error on one storyboard is shown in a message box, and the loop goes on
					// with the next storyboard.
					MessageBox.Show(
						"Could not change Category on Storyboard: " + sb.Title + "\n\nError: " + e.Message,
						"Category Change Error",
						MessageBoxButton.OK,
						MessageBoxImage.Asterisk
						);
				}
			}
		}

		/// <summary>
		/// Returns null when no database is open, the dialog is cancelled, the XML does not parse,
		/// FromXml fails or the conversion wizard is cancelled; otherwise it returns the parsed
		/// tree without saving it.
		/// </summary>
		public static PersistedPropertiesCollection ReadFromFile(string currentProjectRoot)
		{
			if (StateData.Database == null)
			{
				return null;
			}

			var dlg = new Microsoft.Win32.OpenFileDialog();
			dlg.Filter = "XML|*.xml";

			if (dlg.ShowDialog() != true)
				return null;

			XmlDocument doc;
			try
			{
				doc = new XmlDocument();
				doc.LoadXml(File.ReadAllText(dlg.FileName));
			}
			catch (XmlException x)
			{
				MessageBox.Show("Parse error: " + x.Message);
				return null;
			}
			
			var elem = doc.DocumentElement;

			PersistedPropertiesCollection ppc;
			try
			{
				ppc = PersistedPropertiesCollection.FromXml(elem);
			}
			catch (Exception x)
			{
				Console.WriteLine(x.Message);
				MessageBox.Show("Invalid Project Properties.  Import canceled.");
				return null;
			}

			// Case 1: There was no project root variable before and you double clicked the file (i.e. currentProjectRoot == string.Empty)
			// our main project root was not set yet so we won't overwrite any paths upon import, keep it as it was in the intended XML file
			
			var currentOne = currentProjectRoot ?? string.Empty;
			var importOne = ppc.GetPPC("General", new PersistedPropertiesCollection("properties")).GetString("ProjectRoot", string.Empty);
			var useThisInstead = string.Empty;

			if (currentOne == string.Empty)
			{
				if (importOne != string.Empty)
					useThisInstead = importOne;
			}
			// Case 2: There was no project root variable before and you use file open (i.e. importOne == string.Empty)
			// we have a main project path and we want to overwrite the old file path with our current one upon import
			else if (importOne == string.Empty)
			{
				useThisInstead = currentOne;
			}
			// Case 3: the project root variables from both the current project and the imported XML file are the same
			// we don't need to adjust anything, just keep the paths as they were and continue on with the import 
			else if (currentOne == importOne)
			{
				useThisInstead = currentOne;
			}
			// Case 4: The current project root is not the same as the file from the XML being imported
			else if (MessageBox.Show("The Project Root value in the import file is different from the current value.  Do you wish to replace the current value with he value from the import file?\n\nChoose Yes to use the import file value, or No to keep the current value.",
								 "Project Root Value",MessageBoxButton.YesNo,MessageBoxImage.Question) == MessageBoxResult.Yes)
			{
				useThisInstead = importOne;
			}
			else
            {
				useThisInstead = currentOne;
            }

			// The chosen root is written back into the imported General section, so the returned
			// tree carries it; when both roots are empty, it is set to the empty string.
			ppc.GetPPC("General", new PersistedPropertiesCollection("properties")).SetString("ProjectRoot", useThisInstead);

			if (ppc.GetPPC("sbTypeSpecific", null) != null)
			{
				// project from pre-v1.1 version, needs conversion
				ProjectConversionWizard wizard = new ProjectConversionWizard(ppc);
				wizard.ShowDialog();
				if (wizard.DialogResult.HasValue && wizard.DialogResult.Value)
				{
					List<ConvertedStoryboardInfo> storyboards = new List<ConvertedStoryboardInfo>(wizard.ConvertedStoryboards);
					foreach (var sbi in storyboards)
					{
						// Tabs and line breaks are stripped before parsing; if XElement.Parse then
						// fails, the stripped text is stored as the layout unchanged.
						var xml = System.Text.RegularExpressions.Regex.Replace(sbi.Layout, @"\t|\n|\r", "");
						try
						{
							xml = System.Xml.Linq.XElement.Parse(xml).ToString(System.Xml.Linq.SaveOptions.DisableFormatting);
						}
						catch (Exception x)
						{
							Console.WriteLine("Could not parse layout XML.  Data will be saved with some formatting.\n\nError: " + x.Message);
							// ignore
						}

						var template = new PersistedPropertiesCollection(sbi.Name);
						template.SetString("Layout", xml);
						ppc.GetPPC("Templates", new PersistedPropertiesCollection("Templates")).SetPPC(sbi.Name, template);
					}
				}
				else
				{
					// user canceled wizard
					return null;
				}
			}

			// sbTypeSpecific is dropped from the returned tree whether or not the conversion ran.
			ppc.Remove("sbTypeSpecific");
			return ppc;
		}

		/// <summary>
		/// Any exception not handled by an inner catch reaches the outer catch, which shows its
		/// message and returns false.
		/// </summary>
		public static bool ExportToFile()
		{
			try
			{
				if (StateData.Database == null)
				{
					MessageBox.Show("No project is loaded.");
					return false;
				}

				var xml = StateData.Database.Course.GetProjectPropertiesXML();

				if (xml == null)
				{
					MessageBox.Show("There was a problem getting Project Settings from the database.");
					return false;
				}

				try
				{
					var doc = new XmlDocument();
					doc.LoadXml(xml);

					StringBuilder sb = new StringBuilder();
					var stringElement = System.Xml.Linq.XElement.Parse(xml);

					var settings = new XmlWriterSettings()
					{
						OmitXmlDeclaration = false,
						Indent = true,
						NewLineOnAttributes = false
					};

					// Disposing the writer before reading sb flushes its buffered output into the
					// builder.
					using (XmlWriter writer = XmlWriter.Create(sb, settings))
					{
						stringElement.Save(writer);
					}

					xml = sb.ToString();
				}
				catch (InvalidOperationException ex)
				{
					// On a formatting failure, the XML is fetched from the database again and
					// exported unformatted.
					MessageBox.Show("There was a problem formatting Project Settings xml.  Export will procede without formatting.\n\nError: " + ex.Message);
					xml = StateData.Database.Course.GetProjectPropertiesXML();
				}

				// Until a file has been chosen once, the suggested name is "<project title>
				// properties.xml"; after that, the last chosen name is offered.
				var filename = string.IsNullOrEmpty(_lastExportFilename) ? $"{StateData.Database.Title} properties.xml" : _lastExportFilename;

				var dlg = new SaveFileDialog()
				{
					Filter = "xml files (*.xml)|*.xml|All files (*.*)|*.*",
					FileName = filename
				};
				
				// The starting folder falls back from the last export folder to
				// SystemDefaults.PROJECT_FOLDER, and then to the root of drive C.
				if (Directory.Exists(_lastExportPath))
				{
					dlg.InitialDirectory = _lastExportPath;
				}
				else
				if (!String.IsNullOrEmpty(SystemDefaults.PROJECT_FOLDER))
				{
					dlg.InitialDirectory = SystemDefaults.PROJECT_FOLDER;
				}
				else
				{
					dlg.InitialDirectory = "C:\\";
				}

				if (dlg.ShowDialog() == true)
				{
					// The folder and name are remembered before the write, so they are kept even
					// if writing fails.
					_lastExportPath = Path.GetDirectoryName(dlg.FileName);
					_lastExportFilename = Path.GetFileName(dlg.FileName);
				}
				else
				{
					return false;
				}

				filename = Path.GetFileName(dlg.FileName);

				try
				{
					// Written with Encoding.Unicode, that is UTF-16.
					File.WriteAllText(dlg.FileName, xml, Encoding.Unicode);
				}
				catch (Exception x)
				{
					MessageBox.Show(string.Format("could not write to file: {0}\n\nError: {1}", dlg.FileName, x.Message));
					return false;
				}

				MessageBox.Show(string.Format("Properties saved as'{0}'", filename));
				return true;
			}
			catch (Exception e)
			{
				MessageBox.Show(e.Message);
				return false;
			}
		}

		/// <summary>
		/// Reads the "Apps" child-element collection nested inside the general section's "connect"
		/// collection.
		/// </summary>
		public static ChildElementCollection GetApps()
		{
			return General.GetPPC("connect", new PersistedPropertiesCollection("properties")).GetCEC("Apps", new ChildElementCollection("children"));
		}

		/// <summary>
		/// Rebuilt on every access from the StoryboardTypes string; names with no layout definition
		/// are left out of the list.
		/// </summary>
		public static List<StoryboardType> StoryboardList
		{
			get
			{
				if (StateData.Database == null)
				{
					return new List<StoryboardType>();
				}

				string sbTypes = StoryboardTypes;
				if (sbTypes == string.Empty)
				{
					return new List<StoryboardType>();
				}

				sbTypes = sbTypes.Trim(';');

				string[] sbs = sbTypes.Split(';');
				List<StoryboardType> list = new List<StoryboardType>();
				foreach (string sbType in sbs)
				{
					var layoutDefinition = LayoutManager.Layouts.GetLayoutDefinitionOf(sbType);
					if (layoutDefinition != null)
					{
						// A container layout whose category is Undefined is reported as Container;
						// every other layout keeps its own category.
						var category = layoutDefinition.StoryboardType.ToLower() == "container" && layoutDefinition.Category == StoryboardCategories.Undefined
							? StoryboardCategories.Container
							: layoutDefinition.Category;

						list.Add(new StoryboardType(sbType, category));
					}
				}
				return list;
			}
		}

		protected static PersistedPropertiesCollection GetProjectProperties()
		{
			if (StateData.Database == null)
			{
				return new PersistedPropertiesCollection("properties");
			}

			// Fallback order is the local cache, then StateData.ProjectProps, then a new empty
			// collection.
			return _projectProperties ?? StateData.ProjectProps ?? new PersistedPropertiesCollection("properties");
		}

		/// <summary>
		/// Any exception from the save is reported through DatabaseFailure.Report and turned into
		/// false; callers use that result to decide whether to install their edited clone.
		/// </summary>
		protected static bool SaveToCourse(PersistedPropertiesCollection ppc)
		{
			try
			{
				StateData.Database.Course.SaveProjectProperties(ppc);
				return true;
			}
			catch (Exception x)
			{
				DatabaseFailure.Report("save the project settings", x, true);
			}
			return false;
		}
	}
	/// <summary>
	/// Pairs a storyboard type name with its resolved category; the setters are protected, and the
	/// constructor is protected internal.
	/// </summary>
	public class StoryboardType
	{
		
		public string Name { get; protected set; }
		public StoryboardCategories Category { get; protected set; }
		protected internal StoryboardType(string name, StoryboardCategories category)
		{
			Name = name;
			Category = category;
		}
	}
}
