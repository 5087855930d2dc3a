using System.Collections.Generic;

namespace XmlIntelliSense.App.XHelper
{
    /// <summary>
    /// The path of elements from the document root down to the caret, outermost first.
    /// </summary>
    public class XmlElementInformation
    {
        public List<XmlElementQualifiedName> Elements { get; } = new List<XmlElementQualifiedName>();

        /// <summary>
        /// True when the caret is outside every element.
        /// </summary>
        public bool IsEmpty => Elements.Count == 0;
    }
}
