using System.Linq;

namespace ImpressionScribe
{
    /// <summary>
    /// Inserted (or "embedded") content which doesn't require references
    /// The content is a C# code fragment, the text of which is returned unchanged by the ToString method.
    /// </summary>
    public class CodeContent : ITemplateContent
    {
        /// <summary>
        /// the code string itself, returned directly by ToString method
        /// </summary>
        protected string _content = "";

        /// <summary>
        /// Construct a CodeContent pointer from the code fragment in a string
        /// </summary>
        /// <param name="content">The string which represents a C# code fragment</param>
        public CodeContent(string content)
        {
            // A null argument replaces the empty default, so ToString then returns null rather
            // than an empty string.
            _content = content;
        }

        /// <summary>
        /// Save the code text as exactly the text inserted into the lesson, without change
        /// </summary>
        /// <returns>The text contents of the object</returns>
        public override string ToString()
        {
            // No escaping or formatting is applied, so the fragment must already be valid where it
            // is inserted.
            return _content;
        }
    }
}
