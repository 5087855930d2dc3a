/*
 * Represents search hits on named properties: a PropertyContainerMatch groups child matches, which
 * can themselves be containers, under one container name and type. Count then totals the leaf hits
 * across the whole tree.
 */
using Impression.DB;
using Impression.Persistence;
using System.Collections.Generic;

namespace Impression.Components
{
    public class PropertyContainerMatch : PropertyMatch
    {
        public string ContainerName = "";
        public TextFinderContainerTypes ContainerType;
        public string ElementType = "";

        /// <summary>
        /// Children may be plain matches or further containers, and the constructor replaces this
        /// list with the caller's, which may be null.
        /// </summary>
        public List<PropertyMatch> PropertyMatches = new List<PropertyMatch>();

        public PropertyContainerMatch(string propertyName, string containerName, string elementType, TextFinderContainerTypes containerType, List<PropertyMatch> propertyMatches) : base(propertyName)
        {
            ContainerName = containerName;
            ElementType = elementType;
            ContainerType = containerType;
            PropertyMatches = propertyMatches;
        }




        /// <summary>
        /// Counts leaves recursively, not the containers themselves. For children [leaf,
        /// container[leaf, leaf], empty container] it returns 1 + 2 + 0 = 3, and a null list gives
        /// 0.
        /// </summary>
        public int Count
        {
            get
            {
                int count = 0;
                if (PropertyMatches != null)
                {
                    for (int n = 0; n < PropertyMatches.Count; n++)
                    {
                        if (PropertyMatches[n] is PropertyContainerMatch)
                            count += ((PropertyContainerMatch)PropertyMatches[n]).Count;
                        else
                            count += 1;
                    }
                }
                return count;
            }
        }
    }

    public class PropertyMatch
    {
        public string Caption = "";
        public string PropertyName = "";

        public PropertyMatch(string propertyName, string caption = "")
        {
            PropertyName = propertyName;
            Caption = caption;
        }
    }
}
