using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Schema;

namespace XmlIntelliSense.App.XHelper
{
    /// <summary>
    /// Turns a compiled schema set into a flat list of element entries, one per path from a root
    /// element, so a completion list for a path is a single lookup by XPathLikeKey.
    /// </summary>
    public static class XsdParser
    {
        // Recursive content (a Group inside a Group) is followed this many levels per type, and
        // no path grows deeper than MaxDepth; the walk ends there.
        private const int MaxOpenPerType = 2;
        private const int MaxDepth = 12;

        /// <summary>
        /// Lists every global element (IsRoot) and every element reachable below it. An element
        /// whose type is already open MaxOpenPerType times higher on the same path is listed as a
        /// child but not expanded again, so recursive types end the walk.
        /// </summary>
        public static List<XsdElementInformation> AnalyseSchema(XmlSchemaSet set)
        {
            var result = new List<XsdElementInformation>();
            if (!set.IsCompiled)
                set.Compile();

            foreach (XmlSchemaElement root in set.GlobalElements.Values)
            {
                var info = Describe(set, root);
                info.IsRoot = true;
                info.XPathLikeKey = "//" + info.Name;
                result.Add(info);
                Expand(set, root, info, result, new List<XmlSchemaType>());
            }
            return result;
        }

        private static void Expand(XmlSchemaSet set, XmlSchemaElement element, XsdElementInformation info, List<XsdElementInformation> result, List<XmlSchemaType> openTypes)
        {
            var type = element.ElementSchemaType as XmlSchemaComplexType;
            if (type == null)
                return;

            openTypes.Add(type);
            foreach (var child in ChildElements(set, type.ContentTypeParticle))
            {
                var childInfo = Describe(set, child);
                childInfo.XPathLikeKey = info.XPathLikeKey + "/" + childInfo.Name;
                // A name met twice in one content model (e.g. in two branches of a choice) is
                // offered once.
                if (info.Elements.Any(e => e.Name == childInfo.Name))
                    continue;
                info.Elements.Add(childInfo);
                result.Add(childInfo);
                if (openTypes.Count(t => t == child.ElementSchemaType) < MaxOpenPerType && openTypes.Count < MaxDepth)
                    Expand(set, child, childInfo, result, openTypes);
            }
            openTypes.RemoveAt(openTypes.Count - 1);
        }

        private static XsdElementInformation Describe(XmlSchemaSet set, XmlSchemaElement element)
        {
            var info = new XsdElementInformation
            {
                Name = element.QualifiedName.IsEmpty ? element.Name : element.QualifiedName.Name,
                DataType = element.ElementSchemaType?.QualifiedName.Name ?? ""
            };

            if (element.ElementSchemaType is XmlSchemaComplexType complexType)
            {
                foreach (XmlSchemaAttribute attribute in complexType.AttributeUses.Values)
                {
                    info.Attributes.Add(new XsdAttributeInformation
                    {
                        Name = attribute.QualifiedName.Name,
                        DataType = TypeName(attribute.AttributeSchemaType),
                        Default = attribute.DefaultValue
                    });
                }
            }
            return info;
        }

        private static string TypeName(XmlSchemaSimpleType type)
        {
            if (type == null)
                return "";
            if (!type.QualifiedName.IsEmpty)
                return type.QualifiedName.Name;
            // Anonymous restrictions are named by their base type.
            return type.BaseXmlSchemaType?.QualifiedName.Name ?? "";
        }

        private static IEnumerable<XmlSchemaElement> ChildElements(XmlSchemaSet set, XmlSchemaParticle particle)
        {
            switch (particle)
            {
                case XmlSchemaElement element:
                    if (!element.RefName.IsEmpty && element.ElementSchemaType == null && set.GlobalElements[element.RefName] is XmlSchemaElement referenced)
                        yield return referenced;
                    else
                        yield return element;
                    break;
                case XmlSchemaGroupBase group:
                    foreach (XmlSchemaObject item in group.Items)
                        if (item is XmlSchemaParticle p)
                            foreach (var e in ChildElements(set, p))
                                yield return e;
                    break;
                case XmlSchemaGroupRef groupRef when groupRef.Particle != null:
                    foreach (var e in ChildElements(set, groupRef.Particle))
                        yield return e;
                    break;
            }
        }
    }
}
