/*
 * Holds five strings describing the editing context, with each null input turned into an empty
 * string, and joins them with "|" in ToString into a single text form.
 */
using Impression.Persistence;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// A snapshot of the editing context: lesson, tab, property collection, property and view.
    /// </summary>
    public struct ContextStamp
    {
        public readonly string SBID;
        public readonly string Tab;
        public readonly string PpcName;
        public readonly string PropertyName;
        public readonly string View;

        public ContextStamp(string sbid, string tab, PersistedPropertiesCollection ppc,
                            string prop, string view)
        {
            SBID = sbid ?? "";
            Tab = tab ?? "";
            // Only the collection's Name is kept, so a null collection and a null name both give
            // "".
            PpcName = ppc?.Name ?? "";
            PropertyName = prop ?? "";
            View = view ?? "";
        }

        /// <summary>
        /// Example: "L1", "Text", null collection, "Title", null view gives "L1|Text||Title|".
        /// </summary>
        public override string ToString()
            => SBID + "|" + Tab + "|" + PpcName + "|" + PropertyName + "|" + View;
    }
}
