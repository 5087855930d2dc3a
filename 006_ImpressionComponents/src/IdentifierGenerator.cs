using Impression.DB;
using Impression.Persistence;

namespace Impression.Components
{
	public class IdentifierGenerator
	{
		public string LessonID
		{
			get; protected set;
		}
		public ContentDatabase ContentDB
		{
			get; protected set;
		}

		protected string identifierKey;

		/// <summary>
		/// If true, we need to hit the database to get the autonumber
		/// </summary>
		protected bool keyUsesAutonumber;

		protected Detokenizer detokenizer;

		public IdentifierGenerator(Lesson lesson, ContentDatabase contentDB)
			: this(lesson.LessonID, contentDB)
		{
		}

		public IdentifierGenerator(LessonDescription lesson, ContentDatabase contentDB)
			: this(lesson.LessonID, contentDB)
		{ }

		public IdentifierGenerator(string lessonID, ContentDatabase contentDB)
		{
			LessonID = lessonID;
			ContentDB = contentDB;

			// get project properties
			CourseDescription course = contentDB.Course.GetCourseDescription(true);

			// parse from project properties as a whole
			identifierKey = GetIdentifierKey(course.ProjectProperties);
			// Computed once per generator, so later changes to project properties need a new
			// instance.
			keyUsesAutonumber = HasAutonumberTokens(identifierKey);

			detokenizer = new Detokenizer(lessonID, course, contentDB);
		}

		public string GetNextIdentifier(string sbid)
		{
			// With no identifier key configured this stays empty, and the tokens below leave it
			// empty.
			string autonumberKey = identifierKey;
			if (string.IsNullOrEmpty(sbid))
				sbid = "";

			// If we are not using the autonumber, there is no point in calling
			// the database to get the next available autonumber.
			if (keyUsesAutonumber)
			{
				// If fetching the autonumber throws, -1 is substituted, so tokens become "-1"
				// rather than the call failing.
				int autonumber = -1;
				try {
					autonumber = ContentDB.GetNextAutonumber();
				}
				catch (System.Exception) {
					// Not much else we can do here
				}

				autonumberKey = ReplaceAutonumberTokens(autonumberKey, autonumber);
			}

			// Replace all instances of %SBID% in the string in one fell swoop
			autonumberKey = autonumberKey.ReplaceIgnoreCase("%SBID%", sbid);

			// Send the detokenizer off to replace any tokens remaining in the string
			autonumberKey = detokenizer.DetokenizeString(autonumberKey);

			return autonumberKey;
		}

		#region Identifier Tokens

		protected string GetIdentifierKey(PersistedPropertiesCollection projectProps)
		{
			// An empty key means no identifier is generated; the same applies when
			// SupportsIdentifier is false or missing.
			if (projectProps == null)
				return "";

			// Get down to some manageable XML proportions
			var storyboardProperties = projectProps.GetPPC("general", new PersistedPropertiesCollection("properties"));

			// If the overall identifier generation capability is turned off, short circuit...
			if (!storyboardProperties.GetBoolean("SupportsIdentifier", false))
				return "";

			// ...else get the whole identifier key
			return storyboardProperties.GetString("AutogenIdentifierKey", "");
		}

		// Returns true if the source string contains one of our magic %AUTONUMBER% 
		// strings, which tells us we need to call the database to get a new identifier key
		protected bool HasAutonumberTokens(string source)
		{
			// Run the problem horses first
			if (source.ContainsIgnoreCase("%AUTONUMBER%"))
				return true;

			// Now handle the various combinations...
			for (int i = 1; i <= 9; i++)
			{
				// This check has no closing percent sign, so it also matches text the replacement
				// below leaves untouched.
				if (source.ContainsIgnoreCase(string.Format("%AUTONUMBER_{0}", i)))
					return true;
			}

			// None found
			return false;
		}

		protected string ReplaceAutonumberTokens(string source, int autonumber)
		{
			// Run the problem horses first
			source = source.ReplaceIgnoreCase("%AUTONUMBER%", autonumber.ToString());

			// Now handle the various combinations...
			for (int i = 1; i <= 9; i++)
			{
				// Digits 1 to 9 set the minimum width; for example 7 with %AUTONUMBER_3% becomes
				// "007", while 1234 stays "1234".
				source = source.ReplaceIgnoreCase(string.Format("%AUTONUMBER_{0}%",i), GetFormattedAutonumber(autonumber, i));
			}

			return source;
		}

		protected string GetFormattedAutonumber(int number, int digits)
		{
			// PadLeft never truncates, and a negative number is padded before its minus sign, for
			// example "0-1".
			return number.ToString().PadLeft(digits, '0');
		}

		#endregion Identifier Tokens
    }
}
