/*
 * Bundles one storyboard with its matching attributes, properties and child storyboards, and
 * totals the hits.
 */
using Impression.Persistence;
using System.Collections.Generic;

namespace Impression.Components
{
    public class StoryboardMatch
    {
        public Storyboard Storyboard;
        /// <summary>
        /// These pass straight through to Storyboard, so they throw if it is null.
        /// </summary>
        public string Title { get { return Storyboard.Title; } }
        public string Identifier { get { return Storyboard.Identifier; } }
        public string SBType { get { return Storyboard.SBType; } }
        public List<PropertyMatch> AttributeMatches;
        public PropertyContainerMatch PropertyMatches;
        public PropertyContainerMatch ChildrenMatches;
        public StoryboardMatch(Storyboard storyboard, List<PropertyMatch> attributeMatches, PropertyContainerMatch propertyMatches, PropertyContainerMatch childrenMatches)
        {
            Storyboard = storyboard;
            AttributeMatches = attributeMatches;
            PropertyMatches = propertyMatches;
            ChildrenMatches = childrenMatches;
        }

        /// <summary>
        /// Attribute matches count one each, while the two containers count their leaves
        /// recursively. For example, 2 attributes, 3 property leaves and no child matches give 5;
        /// null parts count as 0.
        /// </summary>
        public int Count
        {
            get
            {
                int count = 0;
                if (AttributeMatches != null)
                    count += AttributeMatches.Count;
                if (PropertyMatches != null)
                    count += PropertyMatches.Count;
                if (ChildrenMatches != null)
                    count += ChildrenMatches.Count;
                return count;
            }
        }
    }
}
