/*
 * Searches every storyboard of a lesson for a string and builds a tree of matches. FindTextMatches
 * stores the search options in fields, and StringIsMatch and the Get*Match helpers read those
 * fields instead of taking parameters, so the helpers are only meaningful after it has set them.
 * Each storyboard flows through GetSBMatch, which gathers attribute hits and then recurses through
 * property collections, child elements and element collections. At every level, containers with no
 * matches are dropped. Each call overwrites the fields, so one instance cannot run two searches at
 * once.
 */
using System;
using Impression.Persistence;
using System.Collections.Generic;

namespace Impression.Components
{
    public class TextFinder
    {
        /// <summary>
        /// Reads SupportsIdentifier from the "General" sub-collection and SupportsClassification
        /// from "Classification". A missing sub-collection is replaced by an empty one, so either
        /// flag then defaults to false.
        /// </summary>
        public TextFinder (PersistedPropertiesCollection projectProperties)
        {
            if (projectProperties == null) throw new ArgumentException("Project properties cannot be null.");

            PersistedPropertiesCollection general = projectProperties.GetPPC("General", new PersistedPropertiesCollection("properties"));
            PersistedPropertiesCollection classifications = projectProperties.GetPPC("Classification", new PersistedPropertiesCollection("properties"));
            PersistedPropertiesCollection mediaRes = projectProperties.GetPPC("media", new PersistedPropertiesCollection("properties"));

            supportsIdentifier = general.GetBoolean("SupportsIdentifier", false);
            supportsClassification = classifications.GetBoolean("SupportsClassification", false);
        }

        /// <summary>
        /// Lets a caller pass the two project flags directly instead of reading them from project
        /// properties.
        /// </summary>
        public TextFinder(bool supportsIdentifier, bool supportsClassification)
        {
            this.supportsIdentifier = supportsIdentifier;
            this.supportsClassification = supportsClassification;
        }

        public FindResults FindTextMatches (string textToFind, Lesson lesson, TextFinderLocations locations,
                                         TextFinderMatchTypes matchType, bool matchCase, bool useRawData)
        {
            if (lesson == null) throw new ArgumentException("lesson cannot be null.");

            //Initialize data members
            this.locations = locations;
            this.matchType = matchType;
            this.matchCase = matchCase;
            // Raw data is the opposite of optimize. The only shown effect of optimize is the
            // notice below, and the search still runs afterwards.
            optimize = !(useRawData);
            this.textToFind = textToFind;

            List<StoryboardMatch> sbMatchList = new List<StoryboardMatch>();

            // Returning here also keeps StringIsMatch from running with a null or empty search
            // string, so no storyboard is ever visited for an empty search.
            if (String.IsNullOrEmpty(textToFind))
                //Nothing to search for - return an empty list
                return new FindResults(sbMatchList);

            //Create a temporary map that contains everything in the lesson
            LessonMap searchMap = new LessonMap("searchMap");

            // Appends every map into one temporary map, so that a single ToArray call yields the
            // storyboards of all maps.
            for (int i = 0; i < lesson.Maps.Length; i++)
                searchMap.Append(lesson.Maps[i]);

            if (optimize)
                ShowOptimizationNotice();

            Storyboard[] storyboards = searchMap.ToArray(lesson.Storyboards);

            for (int i = 0; i < storyboards.Length; i++)
            {
                StoryboardMatch sbMatch = GetSBMatch(storyboards[i]);

                // Only storyboards with at least one hit reach FindResults.
                if (sbMatch.Count > 0)
                    sbMatchList.Add(sbMatch);
            }          

            return new FindResults(sbMatchList);
        }

        /// <summary>
        /// Kept out of FindTextMatches so that the search itself loads no Windows Forms and also
        /// runs where Windows Forms is not to be had.
        /// </summary>
        protected void ShowOptimizationNotice()
        {
            System.Windows.Forms.MessageBox.Show(
                "Optimization (use raw data = false) is not supported at this time.",
                "Find",
                System.Windows.Forms.MessageBoxButtons.OK,
                System.Windows.Forms.MessageBoxIcon.Exclamation);
        }

        /// <summary>
        /// Attribute hits, the storyboard's own properties (labelled "Properties") and its children
        /// (labelled "Children") form the three branches of one storyboard's match.
        /// </summary>
        protected StoryboardMatch GetSBMatch (Storyboard sb)
        {
            return new StoryboardMatch(sb, GetSBAttributeMatchList(sb), GetPPCMatch(sb.Properties, "Properties"),
                                       GetCECMatch(sb.Children, "Children"));
        }

        protected List<PropertyMatch> GetSBAttributeMatchList(Storyboard sb)
        {
            List<PropertyMatch> pmList = new List<PropertyMatch> ();

            // Example: with locations = TitleIdentifier | SBType (0xC), Contains, no case match
            // and textToFind "intro", a title "Intro Screen" adds a "title" entry. The identifier
            // is checked only when the project supports identifiers.
            if ((locations & TextFinderLocations.TitleIdentifier) != 0)
            {
                if (StringIsMatch(sb.Title))
                    pmList.Add(new PropertyMatch ("title", "Storyboard Title"));

                if (supportsIdentifier && StringIsMatch(sb.Identifier))
                    pmList.Add(new PropertyMatch("identifier", "Storyboard Identifier"));
            }

            if ((locations & TextFinderLocations.SBType) != 0 && StringIsMatch(sb.SBType))
                pmList.Add(new PropertyMatch("sbtype", "Storyboard Type"));

            // Classification is searched only when both the location flag and the project setting
            // allow it.
            if ((locations & TextFinderLocations.Classification) != 0 && supportsClassification && 
                StringIsMatch(sb.Classification))
                pmList.Add(new PropertyMatch("classification", "Classification"));

            return pmList;
        }

        /// <summary>
        /// Always returns a container, even an empty one; callers check Count before keeping it.
        /// </summary>
        protected PropertyContainerMatch GetPPCMatch(PersistedPropertiesCollection container, string propertyName)
        {
            return new PropertyContainerMatch(propertyName, container.Name, "",
                                              TextFinderContainerTypes.PersistedPropertiesCollection,
                                              GetPropertyMatchList(container));
        }

        /// <summary>
        /// The element-name hit, if any, is added before the property hits, so it comes first in
        /// the list. The element's own properties are then searched as a
        /// PersistedPropertiesCollection.
        /// </summary>
        protected PropertyContainerMatch GetCEMatch (ChildElement container, string propertyName)
        {
            List<PropertyMatch> pl = new List<PropertyMatch> ();

            if ((locations & TextFinderLocations.ChildElementNames) != 0 && StringIsMatch(container.Name))
                pl.Add(new PropertyMatch ("(element name)", ""));

            pl.AddRange(GetPropertyMatchList(container));

            return new PropertyContainerMatch (propertyName, container.Name, container.ElementType, 
                                               TextFinderContainerTypes.ChildElement, pl);
        }

        /// <summary>
        /// Each child is labelled by its index as a string; for example, the third child becomes
        /// "2". Children with no hits are left out.
        /// </summary>
        protected PropertyContainerMatch GetCECMatch(ChildElementCollection container, string propertyName)
        {
            List<PropertyMatch> plist = new List<PropertyMatch> ();

            for (int i = 0; i < container.Length; i++)
            {
                PropertyContainerMatch pc = GetCEMatch(container[i], i.ToString());

                if (pc.Count > 0)
                    plist.Add(pc);
            }

            return new PropertyContainerMatch (propertyName, container.Name, "", 
                                               TextFinderContainerTypes.ChildElementCollection, plist);
        }

        /// <summary>
        /// Returns matches in propertyBag and all of its children
        /// </summary>
        protected List<PropertyMatch> GetPropertyMatchList(PersistedPropertiesCollection container)
        {
            List<PropertyMatch> matches = new List<PropertyMatch> ();

            // Only string, AssetData and PackageData leaves are gated by the TextProperties and
            // Assets flags. Nested elements, collections and element collections are always
            // descended into, whatever the flags. ChildElement is tested before
            // PersistedPropertiesCollection so that an element takes the GetCEMatch path with its
            // name check and element type.
            foreach (string propName in container.PropertyNames)
            {
                object propVal = container.GetValue(propName);

                if (propVal is string && (locations & TextFinderLocations.TextProperties) != 0)
                {
                    //This is a plain string
                    string propValStr = (string)propVal;

                    if (StringIsMatch(propValStr))
                        matches.Add(new PropertyMatch (propName, ""));
                }
                else if (propVal is AssetData && (locations & TextFinderLocations.Assets) != 0)
                {
                    //This is AssetData - check filename, source, and description
                    AssetData ad = (AssetData)propVal;

                    // The else-if chain adds at most one entry per property, even when several
                    // fields match. Fields are tested in the order filename, description, then
                    // source.
                    if (StringIsMatch(ad.Filename))
                        matches.Add(new PropertyMatch(propName, ""));
                    else if (StringIsMatch(ad.Description))
                        matches.Add(new PropertyMatch(propName, ""));
                    else if (StringIsMatch(ad.Source))
                        matches.Add(new PropertyMatch(propName, ""));
                }
                else if (propVal is PackageData && (locations & TextFinderLocations.Assets) != 0)
                {
                    //Check PackageData (folder name, asset filename, description, and source)
                    PackageData pd = (PackageData)propVal;

                    // The folder name is tested first, then the package asset's filename,
                    // description and source. At most one entry is added per property.
                    if (StringIsMatch(pd.FolderName))
                        matches.Add(new PropertyMatch(propName, ""));
                    else if (StringIsMatch(pd.Asset.Filename))
                        matches.Add(new PropertyMatch(propName, ""));
                    else if (StringIsMatch(pd.Asset.Description))
                        matches.Add(new PropertyMatch(propName, ""));
                    else if (StringIsMatch(pd.Asset.Source))
                        matches.Add(new PropertyMatch(propName, ""));
                }
                else if (propVal is ChildElement)
                {
                    PropertyContainerMatch pc = GetCEMatch((ChildElement)propVal, propName);

                    if (pc.Count > 0)
                        matches.Add(pc);
                }
                else if (propVal is PersistedPropertiesCollection)
                {
                    PropertyContainerMatch pc = GetPPCMatch((PersistedPropertiesCollection)propVal, propName);

                    if (pc.Count > 0)
                        matches.Add(pc);
                }
                else if (propVal is ChildElementCollection)
                {
                    PropertyContainerMatch pc = GetCECMatch((ChildElementCollection)propVal, propName);

                    if (pc.Count > 0)
                        matches.Add(pc);
                }
            }

            return matches;
        }

        /// <summary>
        /// An empty source string never matches. The comparison uses the current culture, with or
        /// without case sensitivity depending on matchCase.
        /// </summary>
        protected bool StringIsMatch(string sourceString)
        {
            const StringComparison comparisonType = StringComparison.CurrentCultureIgnoreCase; //Ignores case
            const StringComparison comparisonType_MatchCase = StringComparison.CurrentCulture; //Case must match

            if (sourceString == "") return false;

            StringComparison sc = matchCase ? comparisonType_MatchCase : comparisonType;

            // Example: with textToFind "end" and case ignored, BeginsWith matches "Ending",
            // EndsWith matches "Legend", and Contains matches both. A match type outside these
            // three returns false.
            switch (this.matchType)
            {
                case TextFinderMatchTypes.BeginsWith:
                    return sourceString.StartsWith(textToFind, sc);
                case TextFinderMatchTypes.Contains:
                    return (sourceString.IndexOf(textToFind, sc) != -1);
                case TextFinderMatchTypes.EndsWith:
                    return sourceString.EndsWith(textToFind, sc);
            }

            return false;
        }

        /// <summary>
        /// The two support flags are fixed at construction. The fields below them are reset by
        /// every FindTextMatches call.
        /// </summary>
        protected bool supportsIdentifier;
        protected bool supportsClassification;
        protected TextFinderLocations locations;
        protected TextFinderMatchTypes matchType;
        protected bool matchCase;
        protected bool optimize;

        /// <summary>
        /// Starts as "" so the field is never null before the first search sets it.
        /// </summary>
        protected string textToFind = "";
    }
}
