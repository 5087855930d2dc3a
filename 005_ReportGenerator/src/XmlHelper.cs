/*
 * Finds XML elements by name while ignoring case. FindDescendantsIgnoreCase collects every match
 * in a tree through a recursive walk, and GetFirstChildByNameIgnoreCase checks direct children
 * only.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace ReportGenerator
{
    public class XmlHelper
    {
        public static List<XmlElement> FindDescendantsIgnoreCase(XmlElement rootElement, string elementName)
        {
            var matchingElements = new List<XmlElement>();
            FindDescendantsRecursive(rootElement, elementName, matchingElements);
            return matchingElements;
        }

        /// <summary>
        /// The walk is depth-first and pre-order. The starting node itself is tested first, so the
        /// root can match, and results come back in document order.
        /// </summary>
        private static void FindDescendantsRecursive(XmlNode currentNode, string elementName, List<XmlElement> matchingElements)
        {
            // Name includes any namespace prefix, so a prefixed element matches only when the same
            // prefix is given.
            if (currentNode is XmlElement element && string.Equals(element.Name, elementName, StringComparison.OrdinalIgnoreCase))
            {
                matchingElements.Add(element);
            }

            foreach (XmlNode child in currentNode.ChildNodes)
            {
                FindDescendantsRecursive(child, elementName, matchingElements);
            }
        }

        public static XmlElement GetFirstChildByNameIgnoreCase(XmlElement parentElement, string childName)
        {
            foreach (XmlNode childNode in parentElement.ChildNodes)
            {
                if (childNode is XmlElement childElement && string.Equals(childElement.Name, childName, StringComparison.OrdinalIgnoreCase))
                {
                    return childElement;
                }
            }

            // Returns null when no direct child matches; deeper descendants are not searched.
            return null;
        }
    }
}
