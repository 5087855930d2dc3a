using Impression.Persistence;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.ApplicationServices;
using System;
using System.Data;
using System.IO;
using System.Text;

using System.Windows.Forms;

namespace Impression.Components
{
    /// <summary>
    /// Performs identification and substitution of tokens with appropriate content.
    /// </summary>
    public class Detokenizer
    {
        #region Constructors
        /// <summary>
        /// Initializes the Detokenizer class. All the tokens stored within the database and the LessonDescription are identified and made available for internal use; if no lesson is active, the Current tokens are treated as the default lesson.
        /// </summary>
        /// <param name="contentDB">A database which contains the source data used to translate the tokens.</param>
        public Detokenizer(DB.ContentDatabase contentDB) : this("", contentDB.Course.GetCourseDescription(true), contentDB)
        {
        }

        /// <summary>
        /// Initializes the Detokenizer class. All the tokens stored within the database and the LessonDescription are identified and made available for internal use; if default selection is provided, the Current tokens are treated as the default lesson.
        /// </summary>
        /// <param name="lessonID">The default ID used when contextual lesson is blank.</param>
        /// <param name="contentDB">A database which contains the source data used to translate the tokens.</param>
        /// <remarks>Specifying a default lesson ID is often done because databases allow the selection of a lesson group in which one of the lessons is marked as the default.</remarks>
        public Detokenizer(string lessonID, DB.ContentDatabase contentDB) : this(lessonID, contentDB.Course.GetCourseDescription(true), contentDB)
        {
        }

        /// <summary>
        /// Initializes the Detokenizer class. All the tokens stored within the database and the LessonDescription are identified and made available for internal use; if no lesson is active, the Current tokens are treated as the default lesson.
        /// </summary>
        /// <param name="course">A lesson description active for the selected contentDB.</param>
        /// <param name="contentDB">A database which contains the source data used to translate the tokens.</param>
        public Detokenizer(CourseDescription course, DB.ContentDatabase contentDB) : this("", course, contentDB)
        {
        }

        /// <summary>
        /// Initializes the Detokenizer class. All the tokens stored within the database and the LessonDescription are identified and made available for internal use; if default selection is provided, the Current tokens are treated as the default lesson.
        /// </summary>
        /// <param name="lessonID">The default ID used when a contextual lesson is blank.</param>
        /// <param name="course">A lesson description active for the selected contentDB.</param>
        /// <param name="contentDB">A database which contains the source data used to translate the tokens.</param>
        /// <remarks>Specifying a default lesson ID is often done because databases allow the selection of a lesson group in which one of the lessons is marked as the default.</remarks>
        public Detokenizer(string lessonID, CourseDescription course, DB.ContentDatabase contentDB)
        {
            // A null or empty ID is stored as an empty string, but the lesson and metadata steps
            // below receive the caller's value unchanged.
            LessonID = string.IsNullOrEmpty(lessonID) ? string.Empty : lessonID;
            ContentDB = contentDB;

            // The course's own project properties win. The database copy is read only when the
            // course carries none.
            PersistedPropertiesCollection projectProperties = course.ProjectProperties == null ? contentDB.Course.GetProjectProperties() : course.ProjectProperties;

            // Core tokens must exist first, because the media and export steps detokenize their
            // settings against them. A missing ProjectRoot setting yields an empty project root.
            InitializeCoreTokens(projectProperties.GetPPC("general", new PersistedPropertiesCollection("properties")).GetString("ProjectRoot", ""), contentDB, course);
            InitializeLessonTokens(lessonID, course);
            InitializeMediaTokens(projectProperties.GetPPC("media", new PersistedPropertiesCollection("properties")));
            // Metadata tokens are added only for a non-blank lesson ID. Without them, metadata
            // placeholders such as %METADATA_DESCRIPTION% stay in the text unreplaced.
            if (!string.IsNullOrWhiteSpace(lessonID))
            {
                // Any failure while loading the lesson is swallowed, so construction still
                // succeeds. In that case the metadata tokens are simply absent.
                try
                {
                    InitializeMetadataTokens(contentDB.Lessons.GetLesson(lessonID));
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// A lesson ID used to populate detokenized values with contextual lesson references.
        /// </summary>
        /// <returns>A lesson identifier</returns>
        /// <remarks>This value identifies the current lesson the Detokenizer uses to detokenize tokens.</remarks>
        public string LessonID { get; protected set; } = "";

        /// <summary>
        /// The content database used to assist in detokenizer and provide 
        /// detokenization functions.
        /// </summary>
        public DB.ContentDatabase ContentDB { get; protected set; }

        /// <summary>
        /// Returns the collection of detokenizer contextual references.
        /// </summary>
        /// <returns>Tokens Collection</returns>
        /// <remarks>The detokenizer populates a tokens collection. The tokens are derived from many different sources.</remarks>
        public PersistedPropertiesCollection Tokens { get; protected set; } = new PersistedPropertiesCollection("tokens");
        #endregion

        #region Public Method Signatures
        /// <summary>
        /// Detokenizes the provided path.
        /// </summary>
        /// <param name="source">Path reference including tokens which need to be replaced with absolute path values.</param>
        /// <returns>Detokenized absolute path reference.</returns>
        public string DetokenizePath(string source)
        {
            // Unlike the other Detokenize methods, a null path gives an empty string rather than
            // null, because SafePathname cannot take null.
            if (source == null)
            {
                return string.Empty;
            }

            return SafePathname(DetokenizeString(source));
        }

        /// <summary>
        /// Detokenizes the provided filename.
        /// </summary>
        /// <param name="source">File reference including tokens which need to be replaced with detokenized values.</param>
        /// <returns>Detokenized filename reference</returns>
        public string DetokenizeFilename(string source)
        {
            // The tokens are replaced first and the result is then cleaned. So separators inside
            // token values are removed too, not just separators typed in the source.
            return SafeFilename(DetokenizeString(source));
        }

        /// <summary>
        /// Detokenizes the provided web browser safe references.
        /// </summary>
        /// <param name="source">Web reference including tokens which need to be replaced with detokenized values.</param>
        /// <returns>Web-safe version of referenced.</returns>
        /// <remarks>This method returns a web safe path / filename.</remarks>
        public string DetokenizeWebReference(string source)
        {
            // The tokens are expanded before escaping, so token values are escaped as well.
            return WebifyPath(DetokenizeString(source));
        }

        /// <summary>
        /// Detokenizes the provided string.
        /// </summary>
        /// <param name="source">Source value(s) with tokenized value references.</param>
        /// <returns>Detokenized value.</returns>
        public string DetokenizeString(string source)
        {
            // Null and empty input come back as they are.
            if (string.IsNullOrEmpty(source))
            {
                return source;
            }

            // This is a single pass in the collection's name order. A token value that itself
            // contains a token is only expanded if that inner token comes later in the order. This
            // is why the init methods store values that have already been resolved.
            foreach (string name in Tokens.PropertyNames)
            {
                // Names keep their surrounding percent signs, so %COURSE_TITLE% never matches
                // inside %COURSE_TITLE_PATH%.
                source = source.ReplaceIgnoreCase(name, Tokens.GetString(name, ""));
            }

            // %NEW_GUID% is replaced after the table, so a token value can also produce one. Every
            // occurrence in one call gets the same GUID, and each call makes a new one.
            source = source.ReplaceIgnoreCase("%NEW_GUID%", Guid.NewGuid().ToString("D"));
            return source;
        }

        /// <summary>
        /// Detokenizes the provided manifest.
        /// </summary>
        /// <param name="source">Manifest text with tokenized references.</param>
        /// <returns>Manifest with detokenized references.</returns>
        /// <remarks>This method has special handling for reference types of PATH and FILENAME to support manifest requirements.</remarks>
        public string DetokenizeManifest(string source)
        {
            // Null and empty input come back as they are.
            if (string.IsNullOrEmpty(source))
            {
                return source;
            }

            foreach (string name in Tokens.PropertyNames)
            {
                // Path and filename tokens are turned into escaped forward-slash references for
                // the manifest. For example, "data\My File.xml" becomes "data/My%20File.xml". All
                // other tokens are inserted as raw text.
                if (name.ContainsIgnoreCase("_PATH%"))
                {
                    source = source.ReplaceIgnoreCase(name, WebifyPath(Tokens.GetString(name, "")));
                }
                else if (name.ContainsIgnoreCase("_FILENAME%"))
                {
                    source = source.ReplaceIgnoreCase(name, WebifyPath(Tokens.GetString(name, "")));
                }
                else
                {
                    source = source.ReplaceIgnoreCase(name, Tokens.GetString(name, ""));
                }
            }

            // As in DetokenizeString, all occurrences within one call share a single GUID.
            source = source.ReplaceIgnoreCase("%NEW_GUID%", Guid.NewGuid().ToString("D"));
            return source;
        }

        /// <summary>
        /// Detokenizes the provided metadata.
        /// </summary>
        /// <param name="source">Metadata text with tokenized references.</param>
        /// <returns>Metadata with detokenized references.</returns>
        /// <remarks>This method has special handling for reference types of PATH and FILENAME to support metadata requirements.</remarks>
        public string DetokenizeMetadata(string source)
        {
            // Null and empty input come back as they are.
            if (string.IsNullOrEmpty(source))
            {
                return source;
            }

            foreach (string name in Tokens.PropertyNames)
            {
                // The PATH and FILENAME checks come first. A token name ending in either suffix is
                // always webified, even if it also matches a later branch.
                if (name.ContainsIgnoreCase("_PATH%"))
                {
                    source = source.ReplaceIgnoreCase(name, WebifyPath(Tokens.GetString(name, "")));
                }
                else if (name.ContainsIgnoreCase("_FILENAME%"))
                {
                    source = source.ReplaceIgnoreCase(name, WebifyPath(Tokens.GetString(name, "")));
                }
                else if (name.ContainsIgnoreCase("%METADATA_KEYWORDS%") || name.ContainsIgnoreCase("%META_KEYWORDS%"))
                {
                    // Keywords are stored separated by semicolons. Blank or whitespace entries are
                    // dropped. For example, "math; ;algebra" gives two keyword elements, for
                    // "math" and " algebra"; a word is not trimmed.
                    string[] keywords = Tokens.GetString(name, "").Split(new char[] { ';' });
                    string output = string.Empty;
                    foreach (string word in keywords)
                    {
                        if (!string.IsNullOrWhiteSpace(word))
                        {
                            output += string.Format("<keyword><string>{0}</string></keyword>", word);
                        }
                    }
                    // If every keyword is blank, the token is replaced with an empty string.
                    source = source.ReplaceIgnoreCase(name, output);
                }
                else
                {
                    source = source.ReplaceIgnoreCase(name, Tokens.GetString(name, ""));
                }
            }

            // As in DetokenizeString, all occurrences within one call share a single GUID.
            source = source.ReplaceIgnoreCase("%NEW_GUID%", Guid.NewGuid().ToString("D"));
            return source;
        }

        /// <summary>
        /// Initializes the detokenizer with Export settings (assumes a content project is loaded in a database catalog).
        /// </summary>
        /// <remarks>This method assumes the export settings have been intialized (in ContentProject) and stored in the database.</remarks>
        public void AddExportTokens()
        {
            // This reads the export settings from the database, not from the course passed to the
            // constructor. If there is no export group, all defaults apply.
            AddExportTokens(ContentDB.Course.GetProjectProperties().GetPPC("export", new PersistedPropertiesCollection("export")));
        }

        /// <summary>
        /// Initializes the detokenizer with Export settings.
        /// </summary>
        /// <param name="exportProperties">An export property collection that contains the export settings.</param>
        public void AddExportTokens(PersistedPropertiesCollection exportProperties)
        {
            // These are the defaults used when a setting is missing: "data", "media",
            // "lesson.xml", "imsmanifest.xml" and "course_metadata.xml". Everything else defaults
            // to empty.
            AddExportTokens(exportProperties.GetString("OtherSource", ""),
                            exportProperties.GetString("RootPath", ""),
                            exportProperties.GetString("DataPath", "data"),
                            exportProperties.GetString("MediaPath", "media"),
                            exportProperties.GetString("OtherPath", ""), 
                            exportProperties.GetString("LessonFilename", "lesson.xml"),
                            exportProperties.GetString("ManifestFilename", "imsmanifest.xml"),
                            exportProperties.GetString("MetadataFilename", "course_metadata.xml"),
                            exportProperties.GetString("AdditionalSource", ""),
                            exportProperties.GetString("AdditionalPath", ""),
                            exportProperties.GetString("ZipFilename", ""));
        }

        /// <summary>
        /// Initializes the detokenizer with Export settings.
        /// </summary>
        /// <param name="shellSourcePath">Identifies the source location of the shell file templates for export.</param>
        /// <param name="packageRootPath">Identifies the package root path at time of export.</param>
        /// <param name="lessonDataPath">Identifies relative path to locate lesson data files.</param>
        /// <param name="lessonMediaPath">Identifies relative path to locate media files.</param>
        /// <param name="shellFilesPath">Identifes relative path to locate shell files saved in export.</param>
        /// <param name="lessonFilename">Identifies the filename of the lesson XML file.</param>
        /// <param name="manifestFilename">Identifies the filename of the SCORM required manifest file.</param>
        /// <param name="metadataFilename">Identifies the filename of the metadata file XML file.</param>
        /// <param name="additionalSourcePath">Identifies the source location of the additional files for export.</param>
        /// <param name="additionalFilesPath">Identifies the location of the additional files.</param>
        /// <param name="zipFilename">Identifies the filename of the package zip file.</param>
        public void AddExportTokens(string shellSourcePath,
                                  string packageRootPath,
                                  string lessonDataPath,
                                  string lessonMediaPath,
                                  string shellFilesPath,
                                  string lessonFilename,
                                  string manifestFilename,
                                  string metadataFilename,
                                  string additionalSourcePath,
                                  string additionalFilesPath,
                                  string zipFilename)
        {
            // At the moment, it is not supported to have  a token that is based within itself (for example,
            // one cannot have a packageRootPath like ==> packageRootPath = Path.Combine("%PACKAGE_ROOT_PATH%", "Package"))

            shellSourcePath = GetNonRecursivePathToken(shellSourcePath, "%SHELL_SOURCE_PATH%");
            // Each value has its own token stripped before it is detokenized against the current
            // table. On a first call, other export tokens are not yet in the table, so references
            // between export values stay literal here.
            packageRootPath = GetNonRecursivePathToken(packageRootPath, "%PACKAGE_ROOT_PATH%");
            lessonDataPath = GetNonRecursivePathToken(lessonDataPath, "%PACKAGE_LESSON_DATA_PATH%");
            lessonMediaPath = GetNonRecursivePathToken(lessonMediaPath, "%PACKAGE_LESSON_MEDIA_PATH%");
            shellFilesPath = GetNonRecursivePathToken(shellFilesPath, "%PACKAGE_SHELL_PATH%");
            // The lesson and zip names go through the filename cleanup, which strips backslashes
            // and slashes. The manifest and metadata names go through the path cleanup, which
            // keeps them.
            lessonFilename = GetNonRecursiveFilenameToken(lessonFilename, "%PACKAGE_LESSON_FILENAME%");
            manifestFilename = GetNonRecursivePathToken(manifestFilename, "%MANIFEST_FILENAME%");  // NOTE: Manifest file name will likely not change
            metadataFilename = GetNonRecursivePathToken(metadataFilename, "%METADATA_FILENAME%");  // NOTE: Metadata file name will likely not change
            additionalSourcePath = GetNonRecursivePathToken(additionalSourcePath, "%ADDITIONAL_SOURCE_PATH%");
            additionalFilesPath = GetNonRecursivePathToken(additionalFilesPath, "%PACKAGE_ADDITIONAL_PATH%");
            zipFilename = GetNonRecursiveFilenameToken(zipFilename, "%PACKAGE_ZIP_FILENAME%"); // NOTE: Zip file name will likely not change

            // The order of operations matter for the removing (creating) circular reference
            shellSourcePath = RemoveCircularReference(shellSourcePath, "%SHELL_SOURCE_PATH%",
                                                      packageRootPath, "%PACKAGE_ROOT_PATH%");   // Remove SHELL_SOURCE contained PACKAGE_ROOT
            // Each of these calls drops the secondary token from the primary value, but only when
            // the two values refer to each other. This is what leaves a one-way chain that the
            // second detokenize pass can resolve.
            shellSourcePath = RemoveCircularReference(shellSourcePath, "%SHELL_SOURCE_PATH%",
                                                      lessonDataPath, "%PACKAGE_LESSON_DATA_PATH%");  // Remove SHELL_SOURCE contained LESSON_DATA
            shellSourcePath = RemoveCircularReference(shellSourcePath, "%SHELL_SOURCE_PATH%",
                                                      lessonMediaPath, "%PACKAGE_LESSON_MEDIA_PATH%");  // Remove SHELL_SOURCE contained LESSON_MEDIA
            shellSourcePath = RemoveCircularReference(shellSourcePath, "%SHELL_SOURCE_PATH%",
                                                      shellFilesPath, "%PACKAGE_SHELL_PATH%");  // Remove SHELL_SOURCE contained SHELL_PATH
            shellSourcePath = RemoveCircularReference(shellSourcePath, "%SHELL_SOURCE_PATH%",
                                                      lessonFilename, "%PACKAGE_LESSON_FILENAME%");  // Remove SHELL_SOURCE contained LESSON_FILENAME
            additionalSourcePath = RemoveCircularReference(additionalSourcePath, "%ADDITIONAL_SOURCE_PATH%",
                                                      shellSourcePath, "%SHELL_SOURCE_PATH%");   // Remove ADDITIONAL_SOURCE contained SHELL_SOURCE_PATH
            additionalSourcePath = RemoveCircularReference(additionalSourcePath, "%ADDITIONAL_SOURCE_PATH%",
                                                      packageRootPath, "%PACKAGE_ROOT_PATH%");   // Remove ADDITIONAL_SOURCE contained PACKAGE_ROOT
            additionalSourcePath = RemoveCircularReference(additionalSourcePath, "%ADDITIONAL_SOURCE_PATH%",
                                                      lessonDataPath, "%PACKAGE_LESSON_DATA_PATH%");  // Remove ADDITIONAL_SOURCE contained LESSON_DATA
            additionalSourcePath = RemoveCircularReference(additionalSourcePath, "%ADDITIONAL_SOURCE_PATH%",
                                                      lessonMediaPath, "%PACKAGE_LESSON_MEDIA_PATH%");  // Remove ADDITIONAL_SOURCE contained LESSON_MEDIA
            additionalSourcePath = RemoveCircularReference(additionalSourcePath, "%ADDITIONAL_SOURCE_PATH%",
                                                      shellFilesPath, "%PACKAGE_SHELL_PATH%");  // Remove ADDITIONAL_SOURCE contained SHELL_PATH
            additionalSourcePath = RemoveCircularReference(additionalSourcePath, "%ADDITIONAL_SOURCE_PATH%",
                                                      lessonFilename, "%PACKAGE_LESSON_FILENAME%");  // Remove ADDITIONAL_SOURCE contained LESSON_FILENAME
            // PACKAGE_ROOT is cleaned after SHELL_SOURCE and ADDITIONAL_SOURCE have already been
            // compared against its uncleaned value. Reordering these calls changes which side of a
            // mutual pair keeps its reference.
            packageRootPath = RemoveCircularReference(packageRootPath, "%PACKAGE_ROOT_PATH%",
                                                      lessonDataPath, "%PACKAGE_LESSON_DATA_PATH%");  // Remove PACKAGE_ROOT contained LESSON_DATA
            packageRootPath = RemoveCircularReference(packageRootPath, "%PACKAGE_ROOT_PATH%",
                                                      lessonMediaPath, "%PACKAGE_LESSON_MEDIA_PATH%");  // Remove PACKAGE_ROOT contained LESSON_MEDIA
            packageRootPath = RemoveCircularReference(packageRootPath, "%PACKAGE_ROOT_PATH%",
                                                      shellFilesPath, "%PACKAGE_SHELL_PATH%");  // Remove PACKAGE_ROOT contained SHELL_PATH
            packageRootPath = RemoveCircularReference(packageRootPath, "%PACKAGE_ROOT_PATH%",
                                                      lessonFilename, "%PACKAGE_LESSON_FILENAME%");  // Remove PACKAGE_ROOT contained LESSON_FILENAME
            lessonDataPath = RemoveCircularReference(lessonDataPath, "%PACKAGE_LESSON_DATA_PATH%",
                                                      lessonMediaPath, "%PACKAGE_LESSON_MEDIA_PATH%");  // Remove LESSON_DATA contained LESSON_MEDIA
            lessonDataPath = RemoveCircularReference(lessonDataPath, "%PACKAGE_LESSON_DATA_PATH%",
                                                      shellFilesPath, "%PACKAGE_SHELL_PATH%");  // Remove LESSON_DATA contained SHELL_PATH
            lessonDataPath = RemoveCircularReference(lessonDataPath, "%PACKAGE_LESSON_DATA_PATH%",
                                                      lessonFilename, "%PACKAGE_LESSON_FILENAME%");  // Remove LESSON_DATA contained LESSON_FILENAME
            lessonMediaPath = RemoveCircularReference(lessonMediaPath, "%PACKAGE_LESSON_MEDIA_PATH%",
                                                      shellFilesPath, "%PACKAGE_SHELL_PATH%");  // Remove LESSON_MEDIA contained SHELL_PATH
            lessonMediaPath = RemoveCircularReference(lessonMediaPath, "%PACKAGE_LESSON_MEDIA_PATH%",
                                                      lessonFilename, "%PACKAGE_LESSON_FILENAME%");  // Remove LESSON_MEDIA contained LESSON_FILENAME
            shellFilesPath = RemoveCircularReference(shellFilesPath, "%PACKAGE_SHELL_PATH%",
                                                      lessonFilename, "%PACKAGE_LESSON_FILENAME%");  // Remove SHELL_PATH contained LESSON_FILENAME

            // Update existing tokens if locally cleaned up at this level
            Tokens.SetString("%SHELL_SOURCE_PATH%", shellSourcePath, EncodingTypes.Expanded);
            // These values are stored before the second pass so that DetokenizePath below can
            // substitute export values into one another.
            Tokens.SetString("%ADDITIONAL_SOURCE_PATH%", additionalSourcePath, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_ROOT_PATH%", packageRootPath, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_LESSON_DATA_PATH%", lessonDataPath, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_LESSON_MEDIA_PATH%", lessonMediaPath, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_SHELL_PATH%", shellFilesPath, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_ADDITIONAL_PATH%", additionalFilesPath, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_LESSON_FILENAME%", lessonFilename, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_ZIP_FILENAME%", zipFilename, EncodingTypes.Expanded);

            Tokens.SetString("%MANIFEST_FILENAME%", manifestFilename, EncodingTypes.Expanded);
            Tokens.SetString("%METADATA_FILENAME%", metadataFilename, EncodingTypes.Expanded);

            // NOTE that constant values (e.g., MANIFEST and METADATA FILENAMES) are not cleaned-up for circular
            // nor are they cleaned-up consistent with other (e.g., like removing any special path/filename characters)

            // At this point, the individual tokens will not be recursive, but call recursively detokenize all of them.
            shellSourcePath = DetokenizePath(shellSourcePath);
            // One more pass resolves references between export values. A chain deeper than the
            // table order allows can leave a token unexpanded.
            additionalSourcePath = DetokenizePath(additionalSourcePath);
            packageRootPath = DetokenizePath(packageRootPath);
            lessonDataPath = DetokenizePath(lessonDataPath);
            lessonMediaPath = DetokenizePath(lessonMediaPath);
            shellFilesPath = DetokenizePath(shellFilesPath);
            additionalFilesPath = DetokenizePath(additionalFilesPath);
            // Every value here, including the filenames, goes through the path cleanup. Colons and
            // wildcard characters are removed, and a leading backslash becomes ".\".
            lessonFilename = DetokenizePath(lessonFilename);
            zipFilename = DetokenizePath(zipFilename);
            manifestFilename = DetokenizePath(manifestFilename);
            metadataFilename = DetokenizePath(metadataFilename);

            // Update existing tokens if locally cleaned up via detokenizing at this level
            Tokens.SetString("%SHELL_SOURCE_PATH%", shellSourcePath, EncodingTypes.Expanded);
            // This second store replaces the partly resolved values with their final expanded
            // forms.
            Tokens.SetString("%ADDITIONAL_SOURCE_PATH%", additionalSourcePath, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_ROOT_PATH%", packageRootPath, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_LESSON_DATA_PATH%", lessonDataPath, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_LESSON_MEDIA_PATH%", lessonMediaPath, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_SHELL_PATH%", shellFilesPath, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_ADDITIONAL_PATH%", additionalFilesPath, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_LESSON_FILENAME%", lessonFilename, EncodingTypes.Expanded);
            Tokens.SetString("%PACKAGE_ZIP_FILENAME%", zipFilename, EncodingTypes.Expanded);

            Tokens.SetString("%MANIFEST_FILENAME%", manifestFilename, EncodingTypes.Expanded);
            Tokens.SetString("%METADATA_FILENAME%", metadataFilename, EncodingTypes.Expanded);
        }
        #endregion

        #region Internal Methods
        /// <summary>
        /// Establishes core tokens used in filename or path detokenization.
        /// </summary>
        /// <param name="projectRoot">Absolute path to enclosing project directory.</param>
        /// <param name="contentDB">Database which is reference for tokenizing core tokens.</param>
        /// <param name="course">A description file reference for the lesson of interest.</param>
        protected void InitializeCoreTokens(string projectRoot, DB.ContentDatabase contentDB, CourseDescription course)
        {
            // This is the directory of the running application.
            Tokens.SetString("%APP_PATH%", Path.GetDirectoryName(AppContext.BaseDirectory), EncodingTypes.Expanded);
            // Database types other than these two leave %MDB_PATH% and %DATABASE_CATALOG% unset.
            if (contentDB is DB.MDBContentDatabase)
            {
                Tokens.SetString("%MDB_PATH%", ((DB.MDBContentDatabase)contentDB).DirectoryName, EncodingTypes.Expanded);
                Tokens.SetString("%DATABASE_CATALOG%", contentDB.Title, EncodingTypes.Expanded);
            }
            else if (contentDB is DB.SQLContentDatabase)
            {
                Tokens.SetString("%MDB_PATH%", "", EncodingTypes.Expanded);
                Tokens.SetString("%DATABASE_CATALOG%", ((DB.SQLContentDatabase)contentDB).ContentCatalog, EncodingTypes.Expanded);
            }

            // Each title and identifier is stored three ways: raw, as a path (colons and wildcards
            // removed, backslashes kept) and as a filename (all separators removed).
            Tokens.SetString("%DATABASE_TITLE%", contentDB.Title, EncodingTypes.Expanded);
            Tokens.SetString("%DATABASE_TITLE_PATH%", SafePathname(contentDB.Title), EncodingTypes.Expanded);
            Tokens.SetString("%DATABASE_TITLE_FILENAME%", SafeFilename(contentDB.Title), EncodingTypes.Expanded);
            Tokens.SetString("%COURSE_TITLE%", course.Title, EncodingTypes.Expanded);
            Tokens.SetString("%COURSE_TITLE_PATH%", SafePathname(course.Title), EncodingTypes.Expanded);
            Tokens.SetString("%COURSE_TITLE_FILENAME%", SafeFilename(course.Title), EncodingTypes.Expanded);
            Tokens.SetString("%COURSE_IDENTIFIER%", course.Identifier, EncodingTypes.Expanded);
            Tokens.SetString("%COURSE_IDENTIFIER_PATH%", SafePathname(course.Identifier), EncodingTypes.Expanded);
            Tokens.SetString("%COURSE_IDENTIFIER_FILENAME%", SafeFilename(course.Identifier), EncodingTypes.Expanded);
            Tokens.SetString("%COURSE_CLASSIFICATION%", course.Classification, EncodingTypes.Expanded);

            // Fix-up the project root first with detokenized values
            projectRoot = projectRoot.ReplaceIgnoreCase("%APP_PATH%", Tokens.GetString("%APP_PATH%", ""));
            projectRoot = projectRoot.ReplaceIgnoreCase("%MDB_PATH%", Tokens.GetString("%MDB_PATH%", ""));
            projectRoot = projectRoot.ReplaceIgnoreCase("%DATABASE_CATALOG%", Tokens.GetString("%DATABASE_CATALOG%", ""));
            projectRoot = projectRoot.ReplaceIgnoreCase("%DATABASE_TITLE%", Tokens.GetString("%DATABASE_TITLE%", ""));
            projectRoot = projectRoot.ReplaceIgnoreCase("%DATABASE_TITLE_PATH%", Tokens.GetString("%DATABASE_TITLE_PATH%", ""));
            projectRoot = projectRoot.ReplaceIgnoreCase("%DATABASE_TITLE_FILENAME%", Tokens.GetString("%DATABASE_TITLE_FILENAME%", ""));
            // The replacement order cannot mis-match, because each name closes with a percent
            // sign.
            projectRoot = projectRoot.ReplaceIgnoreCase("%COURSE_TITLE%", Tokens.GetString("%COURSE_TITLE%", ""));
            projectRoot = projectRoot.ReplaceIgnoreCase("%COURSE_TITLE_PATH%", Tokens.GetString("%COURSE_TITLE_PATH%", ""));
            projectRoot = projectRoot.ReplaceIgnoreCase("%COURSE_TITLE_FILENAME%", Tokens.GetString("%COURSE_TITLE_FILENAME%", ""));
            projectRoot = projectRoot.ReplaceIgnoreCase("%COURSE_IDENTIFIER%", Tokens.GetString("%COURSE_IDENTIFIER%", ""));
            projectRoot = projectRoot.ReplaceIgnoreCase("%COURSE_IDENTIFIER_PATH%", Tokens.GetString("%COURSE_IDENTIFIER_PATH%", ""));
            projectRoot = projectRoot.ReplaceIgnoreCase("%COURSE_IDENTIFIER_FILENAME%", Tokens.GetString("%COURSE_IDENTIFIER_FILENAME%", ""));

            // Save once you have replaced everything except for ITSELF.
            Tokens.SetString("%PROJECT_ROOT%", SafePathname(projectRoot), EncodingTypes.Expanded);
        }

        /// <summary>
        /// Establishes lesson specific tokens.
        /// </summary>
        /// <param name="lessonID">Identifies the lesson reference for tokenization.</param>
        /// <param name="course">A description file reference for the lesson of interest.</param>
        protected void InitializeLessonTokens(string lessonID, CourseDescription course)
        {
            // A lesson ID that is not in the course, including an empty one, is typed as
            // Ancillary.
            if (course.LessonDescriptions.Contains(lessonID))
            {
                Tokens.SetInt("%LESSON_TYPE%", (int)course.LessonDescriptions[lessonID].LessonType, EncodingTypes.Expanded);
            }
            else
            {
                Tokens.SetInt("%LESSON_TYPE%", (int)LessonTypes.Ancillary, EncodingTypes.Expanded);
            }

            // Current Lesson Tokens
            LessonDescription current = GetValidDescription(course, lessonID, "_current");
            // %LESSON_ID% is the ID exactly as passed in, even when no matching lesson exists.
            Tokens.SetString("%LESSON_ID%", lessonID, EncodingTypes.Expanded);
            Tokens.SetString("%LESSON_TITLE%", current.Title, EncodingTypes.Expanded);
            Tokens.SetString("%LESSON_IDENTIFIER%", current.Identifier, EncodingTypes.Expanded);
            Tokens.SetString("%LESSON_TITLE_FILENAME%", SafeFilename(current.Title), EncodingTypes.Expanded);
            Tokens.SetString("%LESSON_IDENTIFIER_FILENAME%", SafeFilename(current.Identifier), EncodingTypes.Expanded);

            // Parent Lesson Tokens
            LessonDescription parent = GetValidDescription(course, lessonID, "_parent");
            Tokens.SetString("%PARENT_ID%", parent.LessonID, EncodingTypes.Expanded);
            Tokens.SetString("%PARENT_TITLE%", parent.Title, EncodingTypes.Expanded);
            Tokens.SetString("%PARENT_IDENTIFIER%", parent.Identifier, EncodingTypes.Expanded);
            Tokens.SetString("%PARENT_TITLE_FILENAME%", SafeFilename(parent.Title), EncodingTypes.Expanded);
            Tokens.SetString("%PARENT_IDENTIFIER_FILENAME%", SafeFilename(parent.Identifier), EncodingTypes.Expanded);

            // Top Lesson Tokens
            LessonDescription top = GetValidDescription(course, lessonID, "_topAncestor");
            Tokens.SetString("%TOP_ID%", top.LessonID, EncodingTypes.Expanded);
            Tokens.SetString("%TOP_TITLE%", top.Title, EncodingTypes.Expanded);
            Tokens.SetString("%TOP_IDENTIFIER%", top.Identifier, EncodingTypes.Expanded);
            Tokens.SetString("%TOP_TITLE_FILENAME%", SafeFilename(top.Title), EncodingTypes.Expanded);
            Tokens.SetString("%TOP_IDENTIFIER_FILENAME%", SafeFilename(top.Identifier), EncodingTypes.Expanded);

            // Traverse the path of the Current lesson to all its ancestors, until the Root has been reached 
            Tokens.SetString("%LESSON_TITLE_PATH%", SafeFilename(current.Title), EncodingTypes.Expanded);
            Tokens.SetString("%LESSON_IDENTIFIER_PATH%", SafeFilename(current.Identifier), EncodingTypes.Expanded);

            // The loop ends when the parent lookup returns null, which is taken to mean the root
            // has been passed. Each segment is filename-cleaned, so a slash in a title cannot add
            // a level. For example, top "Unit 1", then "Module A", then current "Intro" gives
            // %LESSON_TITLE_PATH% of "Unit 1\Module A\Intro" and %PARENT_TITLE_PATH% of "Unit
            // 1\Module A".
            LessonDescription thisParent = course.LessonDescriptions[course.Map.ParentOf(lessonID)];
            while (!(thisParent == null))
            {
                // Populate this parent
                Tokens.SetString("%LESSON_TITLE_PATH%", Path.Combine(SafeFilename(thisParent.Title), Tokens.GetString("%LESSON_TITLE_PATH%", "")), EncodingTypes.Expanded);
                Tokens.SetString("%LESSON_IDENTIFIER_PATH%", Path.Combine(SafeFilename(thisParent.Identifier), Tokens.GetString("%LESSON_IDENTIFIER_PATH%", "")), EncodingTypes.Expanded);
                // On the first iteration the parent path token is unset, so Path.Combine with an
                // empty second part returns just the parent's segment.
                Tokens.SetString("%PARENT_TITLE_PATH%", Path.Combine(SafeFilename(thisParent.Title), Tokens.GetString("%PARENT_TITLE_PATH%", "")), EncodingTypes.Expanded);
                Tokens.SetString("%PARENT_IDENTIFIER_PATH%", Path.Combine(SafeFilename(thisParent.Identifier), Tokens.GetString("%PARENT_IDENTIFIER_PATH%", "")), EncodingTypes.Expanded);

                // Prepare for next parent
                thisParent = course.LessonDescriptions[course.Map.ParentOf(thisParent.LessonID)];
            }

            // Grab the last of the path
            Tokens.SetString("%TOP_TITLE_PATH%", SafeFilename(top.Title), EncodingTypes.Expanded);
            Tokens.SetString("%TOP_IDENTIFIER_PATH%", SafeFilename(top.Identifier), EncodingTypes.Expanded);
            // The path tokens are flattened into single filenames by replacing separators with
            // "_". For example, "Unit 1\Module A\Intro" becomes "Unit 1_Module A_Intro".
            Tokens.SetString("%LESSON_TITLE_PATH_FILENAME%", SafeFilename(Tokens.GetString("%LESSON_TITLE_PATH%", ""), "_"), EncodingTypes.Expanded);
            Tokens.SetString("%LESSON_IDENTIFIER_PATH_FILENAME%", SafeFilename(Tokens.GetString("%LESSON_IDENTIFIER_PATH%", ""), "_"), EncodingTypes.Expanded);
            Tokens.SetString("%PARENT_TITLE_PATH_FILENAME%", SafeFilename(Tokens.GetString("%PARENT_TITLE_PATH%", ""), "_"), EncodingTypes.Expanded);
            Tokens.SetString("%PARENT_IDENTIFIER_PATH_FILENAME%", SafeFilename(Tokens.GetString("%PARENT_IDENTIFIER_PATH%", ""), "_"), EncodingTypes.Expanded);
            Tokens.SetString("%TOP_TITLE_PATH_FILENAME%", SafeFilename(Tokens.GetString("%TOP_TITLE_PATH%", ""), "_"), EncodingTypes.Expanded);
            Tokens.SetString("%TOP_IDENTIFIER_PATH_FILENAME%", SafeFilename(Tokens.GetString("%TOP_IDENTIFIER_PATH%", ""), "_"), EncodingTypes.Expanded);
        }

        /// <summary>
        /// Initializes the tokens that specify the media folder.
        /// </summary>
        /// <param name="mediaProperties">The media settings of the project.</param>
        protected void InitializeMediaTokens(PersistedPropertiesCollection mediaProperties)
        {
            // Missing media settings give empty values. Each value first has its own token removed
            // and is then expanded against the core and lesson tokens.
            string mediaPath = GetNonRecursivePathToken(mediaProperties.GetString("MediaPath", ""), "%MEDIA_PATH%");
            string reportPath = GetNonRecursivePathToken(mediaProperties.GetString("ProjectReportPath", ""), "%REPORT_PATH%");
            string reportMediaPath = GetNonRecursivePathToken(mediaProperties.GetString("ReportSubstitutionPath", ""), "%REPORT_MEDIA_PATH%");

            // The order of operations matter for the removing (creating) circular reference
            mediaPath = RemoveCircularReference(mediaPath, "%MEDIA_PATH%", reportPath, "%REPORT_PATH%");  // Remove MEDIA contained REPORT
            mediaPath = RemoveCircularReference(mediaPath, "%MEDIA_PATH%", reportMediaPath, "%REPORT_MEDIA_PATH%");  // Remove MEDIA contained REPORT_MEDIA
            reportPath = RemoveCircularReference(reportPath, "%REPORT_PATH%", reportMediaPath, "%REPORT_MEDIA_PATH%");  // Remove REPORT contained REPORT_MEDIA

            // Update existing tokens if locally cleaned up at this level
            Tokens.SetString("%MEDIA_PATH%", mediaPath, EncodingTypes.Expanded);
            Tokens.SetString("%REPORT_PATH%", reportPath, EncodingTypes.Expanded);
            Tokens.SetString("%REPORT_MEDIA_PATH%", reportMediaPath, EncodingTypes.Expanded);

            // At this point, the individual tokens will not be recursive, but call recursively detokenize all of them.
            mediaPath = DetokenizePath(mediaPath);
            reportPath = DetokenizePath(reportPath);
            reportMediaPath = DetokenizePath(reportMediaPath);

            // Update existing tokens if locally cleaned up via detokenizing at this level
            Tokens.SetString("%MEDIA_PATH%", mediaPath, EncodingTypes.Expanded);
            Tokens.SetString("%REPORT_PATH%", reportPath, EncodingTypes.Expanded);
            Tokens.SetString("%REPORT_MEDIA_PATH%", reportMediaPath, EncodingTypes.Expanded);
        }

        /// <summary>
        /// Initializes the tokens that specify the metadata of the passed lesson.
        /// </summary>
        /// <param name="lesson">The lesson to get the metadata from</param>
        protected void InitializeMetadataTokens(Lesson lesson)
        {
            // Every metadata value defaults to empty. Each value is published under both a
            // METADATA_ and a META_ prefix, so either spelling works in templates.
            string desc = lesson.Properties.GetString("Meta_Description", string.Empty);
            string kw = lesson.Properties.GetString("Meta_Keywords", string.Empty);
            string cn = lesson.Properties.GetString("Meta_CourseNumber", string.Empty);
            string entry = lesson.Properties.GetString("Meta_Entry", string.Empty);
            string prefix = lesson.Properties.GetString("Meta_Prefix", string.Empty);

            Tokens.SetString("%METADATA_DESCRIPTION%", desc, EncodingTypes.Expanded);
            Tokens.SetString("%METADATA_KEYWORDS%", kw, EncodingTypes.Expanded);
            Tokens.SetString("%METADATA_COURSE_NUMBER%", cn, EncodingTypes.Expanded);
            Tokens.SetString("%METADATA_ENTRY%", entry, EncodingTypes.Expanded);
            Tokens.SetString("%METADATA_PREFIX%", prefix, EncodingTypes.Expanded);
            Tokens.SetString("%META_DESCRIPTION%", desc, EncodingTypes.Expanded);
            Tokens.SetString("%META_KEYWORDS%", kw, EncodingTypes.Expanded);
            Tokens.SetString("%META_COURSE_NUMBER%", cn, EncodingTypes.Expanded);
            Tokens.SetString("%META_ENTRY%", entry, EncodingTypes.Expanded);
            Tokens.SetString("%META_PREFIX%", prefix, EncodingTypes.Expanded);
        }

        /// <summary>
        /// Returns a valid lesson description for the provided lesson identifier (contextual or relative) 
        /// or, for abstraction purposes, an empty lesson description with blank identifiers.
        /// </summary>
        /// <param name="course">The course description</param>
        /// <param name="lessonID">Identifies the lesson reference for tokenization.</param>
        /// <param name="relativeLocation">Describes the lesson reference's relative location to another lesson identifier.</param>
        /// <returns>A lesson description for tokenization</returns>
        protected LessonDescription GetValidDescription(CourseDescription course, string lessonID, string relativeLocation)
        {
            LessonDescription result;
            // The current lesson falls back to a description that uses the lesson ID for its ID,
            // title and identifier, so its tokens are never blank when an ID was given.
            if (relativeLocation == "_current")
            {
                try
                {
                    result = course.LessonDescriptions[lessonID];
                    if (result == null)
                    {
                        result = new LessonDescription(lessonID, lessonID, lessonID, LessonTypes.Ancillary, "");
                    }
                }
                catch
                {
                    result = new LessonDescription(lessonID, lessonID, lessonID, LessonTypes.Ancillary, "");
                }
            }
            else
            {
                // Parent and top-ancestor lookups fall back to an all-blank description. Lookup
                // failures from a bad map or a bad index are caught instead of thrown.
                try
                {
                    LessonDescription desc = course.LessonDescriptions[course.Map.RelativeOf(lessonID, relativeLocation)]; //this prevents crashes with invalid relationship configs.
                    if (desc == null)
                    {
                        desc = new LessonDescription("", "", "", LessonTypes.Ancillary, "");
                    }
                    result = desc;
                }
                catch
                {
                    result = new LessonDescription("", "", "", LessonTypes.Ancillary, "");
                }
            }

            return result;
        }

        /// <summary>
        /// Removes a token from a primary source so that it does not contain a reference to itself (circularity)
        /// </summary>
        /// <param name="source">Source value(s) that require recursive removal of token reference.</param>
        /// <param name="token">Token reference to remove.</param>
        /// <returns>Source value without token values.</returns>
        protected string GetNonRecursiveStringToken(string source, string token)
        {
            // This removes the value's own token before expanding, so a value cannot expand into
            // itself.
            source = source.ReplaceIgnoreCase(token, "");
            return DetokenizeString(source);
        }

        /// <summary>
        /// Removes a token from a primary source so that it does not contain a reference to itself (circularity)
        /// and then detokenizes the value into a safe pathname.
        /// </summary>
        /// <param name="source">Source value(s) that require recursive removal of token reference.</param>
        /// <param name="token">Token reference to remove.</param>
        /// <returns>Source value without token values.</returns>
        protected string GetNonRecursivePathToken(string source, string token)
        {
            // This is the same as the string variant, but the result also goes through the path
            // cleanup.
            source = source.ReplaceIgnoreCase(token, "");
            return DetokenizePath(source);
        }

        /// <summary>
        /// Removes a token from a primary source so that it does not contain a reference to itself (circularity)
        /// and then detokenizes the value into a safe filename.
        /// </summary>
        /// <param name="source">Source value(s) that require recursive removal of token reference.</param>
        /// <param name="token">Token reference to remove.</param>
        /// <returns>Source value without token values.</returns>
        protected string GetNonRecursiveFilenameToken(string source, string token)
        {
            // This is the same as the string variant, but the result also goes through the
            // filename cleanup.
            source = source.ReplaceIgnoreCase(token, "");
            return DetokenizeFilename(source);
        }

        /// <summary>
        /// Removes a token within the reference of another token (like Export Path contains Export Root)
        /// </summary>
        /// <param name="primaryItem">Source value that may contain the secondary token.</param>
        /// <param name="primaryToken">Token that the primary value stands for.</param>
        /// <param name="secondaryItem">Value of the secondary token.</param>
        /// <param name="secondaryToken">Token reference to remove.</param>
        /// <returns>Source value without token values.</returns>
        protected string RemoveCircularReference(string primaryItem, string primaryToken, string secondaryItem, string secondaryToken)
        {
            // The primary value is only changed when each value mentions the other's token. A
            // one-way reference is left in place so it can be expanded later. For example, a root
            // of "%PACKAGE_LESSON_DATA_PATH%\out" against data "%PACKAGE_ROOT_PATH%\data" gives a
            // root of "\out".
            if (primaryItem.Contains(secondaryToken) && secondaryItem.ContainsIgnoreCase(primaryToken))
            {
                return primaryItem.ReplaceIgnoreCase(secondaryToken, "");
            }
            return primaryItem;
        }

        /// <summary>
        /// Returns a filename free of invalid characters
        /// </summary>
        /// <param name="filename">The filename to review.</param>
        protected string SafeFilename(string filename)
        {
            return SafeFilename(filename, "");
        }

        /// <summary>
        /// Returns a filename free of invalid characters
        /// </summary>
        /// <param name="filename">The filename to review.</param>
        /// <param name="substitutionChar">What to replace the invalid characters with.</param>
        protected string SafeFilename(string filename, string substitutionChar)
        {
            // With the default empty substitution, separators simply disappear, so "A/B:C" becomes
            // "ABC". The result is trimmed at the end only.
            filename = filename.Replace(@"\", substitutionChar);
            filename = filename.Replace("/", substitutionChar);
            filename = filename.Replace(":", substitutionChar);
            filename = filename.Replace("*", substitutionChar);
            filename = filename.Replace("?", substitutionChar);
            filename = filename.Replace("<", substitutionChar);
            filename = filename.Replace(">", substitutionChar);
            filename = filename.Replace("|", substitutionChar);
            // This is the double-quote character.
            filename = filename.Replace(Strings.Chr(34).ToString(), substitutionChar);
            return filename.TrimEnd();
        }

        /// <summary>
        /// Returns a safe path.
        /// </summary>
        /// <param name="pathname">The full path, unsafe by nature of filename issues.</param>
        protected string SafePathname(string pathname)
        {
            // The drive prefix is set aside so the cleanup below does not strip its colon or its
            // leading backslashes. "C:\x" keeps "C:\", "\\srv\x" keeps "\\", and "\x" becomes
            // ".\x".
            string drive = "";
            if (pathname.IndexOf(@"\\") == 0)
            {
                drive = @"\\";
                pathname = pathname.Substring(2);
            }
            else if (pathname.IndexOf(@":\") == 1)
            {
                drive = pathname.Substring(0, 3);
                pathname = pathname.Substring(3);
            }
            else if (pathname.IndexOf(@"\") == 0) // If first character is the backslash directory, then it implies that Root folder was encoded as blank string.
            {
                drive = ".";
                pathname = pathname.Substring(1);
            }
            pathname = SafePartialPathname(pathname);
            // Path.Combine restores the prefix. An empty input stays empty.
            pathname = Path.Combine(drive, pathname);
            // Replace any double space / backslash combinations with just the backslash
            while (pathname.IndexOf(" \\") > -1)
            {
                pathname = pathname.Replace(" \\", @"\");
            }
            return pathname.TrimEnd();
        }

        /// <summary>
        /// Returns a safe relative path.
        /// </summary>
        /// <param name="pathname">The relative path, unsafe by nature of filename issues.</param>
        protected string SafePartialPathname(string pathname)
        {
            // Forward slashes become backslashes before the backslash cleanup, so mixed separators
            // are collapsed together. Every colon is removed, which is why SafePathname takes a
            // drive off first.
            pathname = pathname.Replace("/", @"\");
            pathname = pathname.Replace(":", "");
            pathname = pathname.Replace("*", "");
            pathname = pathname.Replace("?", "");
            pathname = pathname.Replace("<", "");
            pathname = pathname.Replace(">", "");
            pathname = pathname.Replace("|", "");
            pathname = pathname.Replace(Strings.Chr(34).ToString(), "");
            // Leading separators are stripped, so the result is always relative.
            while (pathname.IndexOf(@"\") == 0)
            {
                pathname = pathname.Substring(1);
            }
            // Repeated separators collapse to one. For example, "a\\\b" becomes "a\b".
            while (pathname.Contains(@"\\"))
            {
                pathname = pathname.Replace(@"\\", @"\");
            }
            return pathname;
        }

        /// <summary>
        /// Returns a string that is safe for a web path or filename.
        /// </summary>
        /// <param name="relativePath">Provides the path to convert.</param>
        /// <remarks>This function was tweaked to handle apostrophes, dollar signs, and plus signs as per
        /// http://stackoverflow.com/questions/6643183/uri-escapeuristring-to-replace-apostrophe-remains-as-apostrophe
        /// </remarks>
        protected string WebifyPath(string relativePath)
        {
            // EscapeUriString leaves apostrophes, plus signs and dollar signs as they are, so
            // those are encoded afterward. Doing them after escaping keeps the new percent signs
            // from being escaped again.
            return Uri.EscapeUriString(relativePath.Replace(@"\", "/")).Replace("'", "%27").Replace("+", "%2B").Replace("$", "%24");
        }
        #endregion
    }
}
