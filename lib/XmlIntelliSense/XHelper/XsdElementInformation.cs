using System.Collections.Generic;

namespace XmlIntelliSense.App.XHelper
{
    /// <summary>
    /// An element declared by the schema at one path, with the child elements and attributes it
    /// may hold there.
    /// </summary>
    public class XsdElementInformation
    {
        public string Name { get; set; }

        /// <summary>
        /// The schema type name of the element, or "" for an anonymous type.
        /// </summary>
        public string DataType { get; set; }

        /// <summary>
        /// True for the schema's global elements, which may stand as the document root.
        /// </summary>
        public bool IsRoot { get; set; }

        /// <summary>
        /// "//" followed by the element names from the root down, joined with "/", for example
        /// "//Layout/Group".
        /// </summary>
        public string XPathLikeKey { get; set; }

        public List<XsdElementInformation> Elements { get; } = new List<XsdElementInformation>();

        public List<XsdAttributeInformation> Attributes { get; } = new List<XsdAttributeInformation>();
    }

    /// <summary>
    /// An attribute an element may carry, with its type and default value (null when none).
    /// </summary>
    public class XsdAttributeInformation
    {
        public string Name { get; set; }
        public string DataType { get; set; }
        public object Default { get; set; }
    }
}
