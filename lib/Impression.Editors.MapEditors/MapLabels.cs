namespace Impression.Editors.MapEditors
{
    internal static class MapLabels
    {
        /// <summary>The node text for a title and identifier in a label style; "[untitled]" stands in for a missing text.</summary>
        internal static string Text(string title, string identifier, LabelStyles style)
        {
            title = string.IsNullOrEmpty(title) ? "[untitled]" : title;
            identifier = string.IsNullOrEmpty(identifier) ? "[untitled]" : identifier;
            switch (style)
            {
                case LabelStyles.Identifier: return identifier;
                case LabelStyles.TitleIdentifier: return title + " (" + identifier + ")";
                case LabelStyles.IdentifierTitle: return identifier + " (" + title + ")";
                default: return title;
            }
        }
    }
}
