using System;
using System.Xml;
using System.Text;
using Impression.DB;
using Impression.Persistence;

namespace Impression.Components
{
    /// <summary>
    /// Formats lessons and storyboards as XML.
    /// </summary>
    public class XmlFormatter
    {
        /// <summary>
        /// Gets the xml output flags as specified in the XML/Export section of the project properties.
        /// </summary>
        /// <param name="projectProps">Project properties collection</param>
        public static XmlOutputFlags GetXmlOutputFlags (PersistedPropertiesCollection projectProps)
        {
            // Null project properties are treated as empty, so DefaultFlags applies.
            if (projectProps == null)
                projectProps = new PersistedPropertiesCollection("properties");

            // A missing Export section also falls back to DefaultFlags.
            PersistedPropertiesCollection xmlPpc = projectProps.GetPPC("Export", new PersistedPropertiesCollection("properties"));

            // The stored int is cast straight to the flags enum without checking its bits. A
            // stored value of 0x40 | 0x80 = 192 means pretty print plus the declaration.
            return (XmlOutputFlags)xmlPpc.GetInt("LessonXMLOutputFlags", Convert.ToInt32(DefaultFlags));
        }

        /// <summary>
        /// Adds the lesson tokens to the lesson properties if the project properties ask for them.
        /// </summary>
        public static void AddLessonTokensIfNeeded(Lesson lesson, ContentDatabase contentDB, PersistedPropertiesCollection projectProps)
        {
            // The tokens are written only when the IncludeLessonTokens bit (0x200) is set in the
            // project's flags.
            if (ShouldIncludeLessonTokens(XmlFormatter.GetXmlOutputFlags(projectProps)))
            {
                //Add lesson tokens so that should the lesson move, we can reconstruct
                //the parent or top title/identifier paths

                Detokenizer dt = new Detokenizer(lesson.LessonID, contentDB);

                // Each token the Detokenizer does not supply is stored as an empty string, so all
                // fourteen keys are always present.
                PersistedPropertiesCollection ppc = new PersistedPropertiesCollection("Tokens");
                ppc.SetString("DatabaseTitle", dt.Tokens.GetString("%DATABASE_TITLE%", ""), EncodingTypes.None);
                ppc.SetString("LessonID", dt.Tokens.GetString("%LESSON_ID%", ""), EncodingTypes.None);
                ppc.SetString("LessonTitle", dt.Tokens.GetString("%LESSON_TITLE%", ""), EncodingTypes.None);
                ppc.SetString("LessonIdentifier", dt.Tokens.GetString("%LESSON_IDENTIFIER%", ""), EncodingTypes.None);
                ppc.SetString("LessonTitlePath", dt.Tokens.GetString("%LESSON_TITLE_PATH%", ""), EncodingTypes.None);
                ppc.SetString("LessonIdentifierPath", dt.Tokens.GetString("%LESSON_IDENTIFIER_PATH%", ""), EncodingTypes.None);
                ppc.SetString("ParentTitle", dt.Tokens.GetString("%PARENT_TITLE%", ""), EncodingTypes.None);
                ppc.SetString("ParentIdentifier", dt.Tokens.GetString("%PARENT_IDENTIFIER%", ""), EncodingTypes.None);
                ppc.SetString("ParentTitlePath", dt.Tokens.GetString("%PARENT_TITLE_PATH%", ""), EncodingTypes.None);
                ppc.SetString("ParentIdentifierPath", dt.Tokens.GetString("%PARENT_IDENTIFIER_PATH%", ""), EncodingTypes.None);
                ppc.SetString("TopTitle", dt.Tokens.GetString("%TOP_TITLE%", ""), EncodingTypes.None);
                ppc.SetString("TopIdentifier", dt.Tokens.GetString("%TOP_IDENTIFIER%", ""), EncodingTypes.None);
                ppc.SetString("TopTitlePath", dt.Tokens.GetString("%TOP_TITLE_PATH%", ""), EncodingTypes.None);
                ppc.SetString("TopIdentifierPath", dt.Tokens.GetString("%TOP_IDENTIFIER_PATH%", ""), EncodingTypes.None);

                // This changes the lesson itself, so later serialisations also carry the Tokens
                // section.
                lesson.Properties.SetPPC("Tokens", ppc, EncodingTypes.None);
            }
        }

        /// <summary>
        /// Returns XmlDocument based on the default flags.
        /// </summary>
        /// <param name="lesson">The lesson to format.</param>
        public static XmlDocument GetFormattedXml(Lesson lesson)
        {
            return GetFormattedXml(lesson, DefaultFlags);
        }

        /// <summary>
        /// Returns XmlDocument based on the setting located in projectProps.Export.LessonXMLOutputFlags.
        /// </summary>
        /// <param name="projectProps">PersistedPropertiesCollection that is expected to contain a PPC 
        /// named Export that in turn will contain an int named LessonXMLOutputFlags.</param>
        public static XmlDocument GetFormattedXml(Lesson lesson, PersistedPropertiesCollection projectProps)
        {
            return GetFormattedXml(lesson, GetXmlOutputFlags(projectProps));
        }

        /// <summary>
        /// Returns an XmlDocument containing the lesson in an XML format.
        /// </summary>
        /// <param name="lesson">The lesson to format.</param>
        /// <param name="flags">The output flags.</param>
        public static XmlDocument GetFormattedXml(Lesson lesson, XmlOutputFlags flags)
        {
            // Leaves out the lesson tokens; AddLessonTokensIfNeeded has to be called beforehand if
            // they are wanted.
            return GetFormattedXml(lesson.ToXmlString(false, ShouldUseEncodingValues(flags)), flags);
        }

        /// <summary>
        /// Returns an XmlDocument containing the storyboard in an XML format.
        /// </summary>
        public static XmlDocument GetFormattedXml(Storyboard sb)
        {
            return GetFormattedXml(sb, DefaultFlags);
        }

        /// <summary>
        /// Returns XmlDocument based on the setting located in projectProps.Export.LessonXMLOutputFlags.
        /// </summary>
        public static XmlDocument GetFormattedXml(Storyboard sb, PersistedPropertiesCollection projectProps)
        {
            return GetFormattedXml(sb, GetXmlOutputFlags(projectProps));
        }

        /// <summary>
        /// Returns an XmlDocument containing the storyboard in an XML format.
        /// </summary>
        public static XmlDocument GetFormattedXml(Storyboard sb, XmlOutputFlags flags)
        {
            return GetFormattedXml(sb, flags, false);
        }

        /// <summary>
        /// This will return the storyboard as a properly formed lesson.
        /// </summary>
        /// <param name="createLesson">
        /// This parameter is sort of a trick.  If set to true, this storyboard is wrapped up in a lesson and then that 
        /// lesson is returned, WITHOUT any lesson tokens included.  If set to false, the XML for the storyboard is returned.
        /// </param>
        public static XmlDocument GetFormattedXml(Storyboard sb, bool createLesson)
        {
            return GetFormattedXml(sb, DefaultFlags, createLesson);
        }

        /// <summary>
        /// Returns the storyboard XML based on the setting located in projectProps.Export.LessonXMLOutputFlags.
        /// </summary>
        public static XmlDocument GetFormattedXml(Storyboard sb, PersistedPropertiesCollection projectProps, bool createLesson)
        {
            return GetFormattedXml(sb, GetXmlOutputFlags(projectProps), createLesson);
        }

        /// <summary>
        /// This will return the storyboard as a properly formed lesson.
        /// </summary>
        /// <param name="createLesson">
        /// This parameter is sort of a trick.  If set to true, this storyboard is wrapped up in a lesson and then that 
        /// lesson is returned, WITHOUT any lesson tokens included.  If set to false, the XML for the storyboard is returned.
        /// </param>
        public static XmlDocument GetFormattedXml(Storyboard sb, XmlOutputFlags flags, bool createLesson)
        {
            // The wrapping lesson is named after the storyboard title. The storyboard has to be
            // both appended to the default map and added to Storyboards, or it would not appear in
            // the lesson output.
            if (createLesson)
            {
                //Create a lesson and then dump it
                Lesson lesson = new Lesson (sb.Title, true);
                lesson.Maps.DefaultMap.Append(sb);
                lesson.Storyboards.Add(sb);

                //Note: lesson tokens are not added here
                return GetFormattedXml(lesson, flags);
            }
            else
            {
                return GetFormattedXml(sb.ToXmlString(ShouldUseEncodingValues(flags)), flags);
            }
        }

        /// <summary>
        /// Generic Xml Dumper
        /// </summary>
        public static XmlDocument GetFormattedXml(String sourceXml, XmlOutputFlags flags)
        {
            // Formatting takes two passes. The source is written out with the chosen indentation,
            // then reloaded with whitespace kept so that indentation survives in the returned
            // document.
            XmlDocument resultDoc = new XmlDocument();
            XmlWriterSettings ws = new XmlWriterSettings();

            //Create a formatted version of the XML
            StringBuilder sb = new StringBuilder();
            XmlDocument doc = new XmlDocument();
            // Malformed source XML throws here, before any output is built.
            doc.LoadXml(sourceXml);

            ws.Indent = ShouldPrettyPrint(flags);
            ws.IndentChars = "\t";
            // The encoding setting has no effect on the text, because a StringBuilder writer is
            // always UTF-16. The declaration is therefore rebuilt below.
            ws.Encoding = System.Text.Encoding.UTF8;

            XmlWriter w = XmlWriter.Create(sb, ws);
            doc.WriteTo(w);
            w.Flush(); w.Close();

            //load to the result document
            resultDoc.PreserveWhitespace = true;
            // Without PreserveWhitespace the tabs added by the writer would be dropped on load.
            resultDoc.LoadXml(sb.ToString());

            //remove any current declarations (we don't necessarily want the old one)
            if (resultDoc.FirstChild != null && resultDoc.FirstChild is System.Xml.XmlDeclaration)
                resultDoc.RemoveChild(resultDoc.FirstChild);

            //Add an XML processing instruction if needed
            if (ShouldIncludeProcessingInstructions(flags))
            {
                // A processing instruction named "xml" is what serialises as the XML declaration,
                // stating UTF-8 regardless of the writer's encoding.
                XmlProcessingInstruction xpi = resultDoc.CreateProcessingInstruction("xml", "version=\"1.0\" encoding=\"utf-8\"");

                resultDoc.InsertBefore(xpi, resultDoc.FirstChild);
            }

            return resultDoc;
        }

        /// <summary>Default settings</summary>
        public static XmlOutputFlags DefaultFlags;

        /// <summary>
        /// Returns true unless the flags indicate that property values should not be encoded.
        /// </summary>
        protected static bool ShouldUseEncodingValues(XmlOutputFlags flags)
        {
            // Encoding is on by default; only the DontEncodeProperties bit (0x100) turns it off.
            return (flags & XmlOutputFlags.DontEncodeProperties) == 0;
        }

        /// <summary>
        /// If flags parm indicates that we want to use pretty printing
        /// </summary>
        static protected bool ShouldPrettyPrint(XmlOutputFlags flags)
        {
            return (flags & XmlOutputFlags.Prettyprint) != 0;
        }

        /// <summary>
        /// If flags parm indicateds that we want to include the xml processing instructions
        /// </summary>
        static protected bool ShouldIncludeProcessingInstructions(XmlOutputFlags flags)
        {
            return (flags & XmlOutputFlags.IncludeProcessingInstructions) != 0;
        }

        /// <summary>
        /// Gets a value indicating whether or not to include lesson tokens.
        /// </summary>
        /// <param name="flags">XmlFlags settings contains the flag to determine whether or not to include</param>
        static protected bool ShouldIncludeLessonTokens(XmlOutputFlags flags)
        {
            return (flags & XmlOutputFlags.IncludeLessonTokens) != 0;
        }
    }
}
