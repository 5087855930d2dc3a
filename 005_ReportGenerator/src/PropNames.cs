/*
 * Builds lists of property names by parsing XML layout strings kept in the project's persisted
 * properties and collecting the propertyName attributes of the layout elements that fit the
 * request. Each public Get method calls a private underscore-prefixed worker, turns a null result
 * into an empty list, and several of them put a blank entry first when the list is not empty.
 * Every worker wraps its work in try/catch and returns an empty list when something fails. The
 * layout source depends on the worker: the active template's storyboard Layout, the sbGeneral
 * commonLayout, the lesson template Layout, or the layout of a Canvas action. Paragraph elements
 * have their element kinds filtered by the paragraph data's DataType, while graphic elements read
 * only graphic entries. Static lists keep state between calls: GetStoryboardProperties and
 * GetCommonProperties reuse a cached list, and the default common text names are built once.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace ReportGenerator
{
    public static class PropNames
    {
        /// <summary>
        /// Cache written by _getStoryboardProperties on each path that builds a list from a layout.
        /// Failure paths return a new empty list and leave the cache as it was.
        /// GetStoryboardProperties returns this same instance, so anything a caller adds to the
        /// returned list is still there on later cached calls.
        /// </summary>
        static List<string> _storyboardProps = new List<string>();
        /// <summary>
        /// Cache written by _getCommonProperties whenever it builds a list from commonLayout. It
        /// follows the same rules as _storyboardProps: failures leave it unchanged, and callers
        /// receive the stored instance itself.
        /// </summary>
        static List<string> _commonProps = new List<string>();
        /// <summary>
        /// Read by GetCommonChildElementCollections as its cache. While the list is empty, that
        /// getter rebuilds through _getCommonChildElementCollections.
        /// </summary>
        static List<string> _commonChildElementCollections = new List<string>();
        /// <summary>
        /// Leading names for Text paragraph data in _getCommonProperties. The list is filled only
        /// while it is empty, from flags in sbGeneral and classification, and it always ends with
        /// "Category". After the first build it is never empty again, so those flags are not read
        /// again for the rest of the process; ClearAll does not empty it.
        /// </summary>
        static List<string> _defualtCommonTextProperties = new List<string>();

        #region Clear Lists

        /// <summary>
        /// Empties only the storyboard cache, so the next GetStoryboardProperties call rebuilds
        /// from the layout even when alwaysGetNew is false. _commonProps and the default common
        /// text names keep their contents.
        /// </summary>
        public static void ClearAll()
        {
            _storyboardProps.Clear();
        }

        #endregion

        #region Get Lists

        /// <summary>
        /// Gets all possible attribute names for the storyboard elements
        /// </summary>
        /// <param name="alwaysGetNew">
        /// when true, a new list will be generated.
        /// if false then it will return the _storyboardProps cached list
        /// </param>
        /// <returns></returns>
        public static List<string> GetStoryboardProperties(iDocumentElement element, bool alwaysGetNew)
        {
            // Rebuilds when asked to or when the cache is empty; otherwise it returns the cached
            // list whatever element is passed. So a list built for an Asset paragraph comes back
            // for a Text paragraph until alwaysGetNew is true or ClearAll runs. If the worker
            // stores an empty list, the cache stays empty and the next call rebuilds again.
            return alwaysGetNew || _storyboardProps.Count == 0 ? _getStoryboardProperties(element) : _storyboardProps;
        }

        public static List<string> GetCommonProperties(iDocumentElement element, bool alwaysGetNew)
        {
            // Same caching rule for the commonLayout names held in _commonProps. The cached list
            // is reused unless alwaysGetNew is true or it is empty, whichever element is passed.
            return alwaysGetNew || _commonProps.Count == 0 ? _getCommonProperties(element) : _commonProps;
        }

        public static List<string> GetCommonChildElementCollections(bool alwaysGetNew)
        {
            // Takes no element because collection names come only from the sbGeneral commonLayout.
            // The field is used when it is non-empty; otherwise the worker runs.
            return alwaysGetNew || _commonChildElementCollections.Count == 0 ? _getCommonChildElementCollections() : _commonChildElementCollections;
        }

        public static List<string> GetChildElementNames(iDocumentElement element, string collectionName)
        {
            // No blank entry is added here, because _getChildElementNames inserts its own on
            // success; the ?? only guards against a null result.
            return _getChildElementNames(element, collectionName) ?? new List<string>();
        }

        public static List<string> GetChildren(iDocumentElement element)
        {
            // Like GetChildElementNames, this wrapper adds no blank, since _getChildren already
            // puts one at index 0.
            return _getChildren(element) ?? new List<string>();
        }

        public static List<string> GetCanvasActions(iDocumentElement element)
        {
            // _getCanvasActions adds its own blank first entry when it finds any action, so this
            // wrapper adds none.
            return _getCanvasActions(element) ?? new List<string>();
        }

        public static List<string> GetCommonChildElementPropertyNames(iDocumentElement element, string collectionName, string childElementName)
        {
            // Adds a blank at index 0 only when names were found, so an empty result stays empty.
            // Example: a worker result of ["Title", "Body"] becomes ["", "Title", "Body"]. Each
            // worker returns a newly built list, so the insert changes no shared state.
            List<string> tempList = _getCommonChildElementPropertyNames(element, collectionName, childElementName) ?? new List<string>();
            if (tempList.Count > 0)
                tempList.Insert(0, "");

            return tempList;
        }

        public static List<string> GetCommonChildElementWherePropertyNames(iDocumentElement element, string collectionName, string childElementName)
        {
            // Same blank-prefix rule. A null or empty collectionName makes the worker return an
            // empty list, so no blank is added.
            List<string> tempList = _getCommonChildElementWherePropertyNames(element, collectionName, childElementName) ?? new List<string>();
            if (tempList.Count > 0)
                tempList.Insert(0, "");

            return tempList;
        }

        public static List<string> GetChildPropertyNames(iDocumentElement element)
        {
            List<string> tempList = _getChildPropertyNames(element) ?? new List<string>();
            // For graphic elements the worker may already have put a blank first, which makes the
            // list non-empty. When no sequencer item matched, the worker returns [""] and this
            // adds a second blank, giving ["", ""].
            if (tempList.Count > 0)
                tempList.Insert(0, "");

            return tempList;
        }

        public static List<string> GetChildWherePropertyNames(iDocumentElement element)
        {
            List<string> tempList = _getChildWherePropertyNames(element) ?? new List<string>();
            // Same blank-prefix rule, applied to the textfield, list, number and checkbox names
            // from the element's sequencer item.
            if (tempList.Count > 0)
                tempList.Insert(0, "");

            return tempList;
        }

        public static List<string> GetActionPropertyNames(iDocumentElement element)
        {
            List<string> tempList = _getActionPropertyNames(element) ?? new List<string>();
            // A query without an ActionType gives an empty list, so no blank is added; otherwise
            // the names from that action's layout get the blank first.
            if (tempList.Count > 0)
                tempList.Insert(0, "");

            return tempList;
        }

        public static List<string> GetActionWherePropertyNames(iDocumentElement element)
        {
            List<string> tempList = _getActionWherePropertyNames(element) ?? new List<string>();
            // Same blank-prefix rule for the action "where" names, which do not depend on
            // DataType.
            if (tempList.Count > 0)
                tempList.Insert(0, "");

            return tempList;
        }

        public static List<string> GetElementTypes(iDocumentElement element)
        {
            // _getElementTypes always puts a blank first when the layout parses, so this wrapper
            // adds none.
            return _getElementTypes(element) ?? new List<string>();
        }

        /// <summary>
        /// Lists the elementType attribute values of the top-level sequencer elements in the active
        /// template's storyboard layout. Example: a root holding &lt;AudioSequencer
        /// elementType="narration"/&gt; and &lt;Sequencer elementType="slide"/&gt; gives ["",
        /// "narration", "slide"]. Sequencers without elementType add nothing, and duplicates are
        /// kept.
        /// </summary>
        static List<string> _getElementTypes(iDocumentElement element)
        {
            try
            {
                // Without an active template there is no storyboard type to look up, so the method
                // returns before any layout is read.
                if(ProjectVariables.ActiveDocumentTemplate == null)
                    return new List<string>();

                //figureout what storyboard type it is and the layout is
                Impression.Persistence.PersistedPropertiesCollection ProjectProperties = ConnectionInformation.ProjectProperties;
                string storyboardType = ProjectVariables.ActiveDocumentTemplate.StoryboardType;
                // The layout XML sits under templates, then the storyboard type, then the "Layout"
                // string. Each GetPPC call receives a new collection named "properties" as its
                // second argument.
                string spLayout = ProjectProperties.GetPPC("templates", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetPPC(storyboardType, new Impression.Persistence.PersistedPropertiesCollection("properties")).GetString("Layout", string.Empty);

                //if layout is not emty and is valid
                if (!string.IsNullOrEmpty(spLayout))
                {
                    try
                    {
                        // Only direct children of the layout root are checked. Names are
                        // lower-cased before EndsWith("sequencer"), so "Sequencer",
                        // "AudioSequencer" and "TimeSequencer" all match. Malformed XML throws
                        // here; the empty catch below swallows it, and the method falls through to
                        // the empty-list return.
                        List<string> elementTypesList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer"))
                                .Attributes("elementType").Select(i => i.Value).ToList();
                        if(elementTypesList != null)
                        {
                            // The blank goes in even when no sequencer carries an elementType, so
                            // a parsed layout always gives at least [""].
                            elementTypesList.Insert(0, "");
                            return elementTypesList;
                        }
                    }
                    catch
                    {
                    }
                }

                return new List<string>();
            }
            catch (Exception e)
            {
                // Writes the full exception text, stack trace included, to the console; the caller
                // only sees an empty list.
                Console.WriteLine(e.ToString());
                return new List<string>();
            }
        }

        /// <summary>
        /// Walks the sbGeneral commonLayout in three steps. It takes the first top-level element
        /// whose propertyName equals collectionName, then that element's first direct child whose
        /// propertyName equals childElementName. It then lists the propertyName values found under
        /// that child, chosen by the element's kind and data. First throws when nothing matches,
        /// and the inner catch turns that, like malformed XML, into an empty list without logging.
        /// </summary>
        static List<string> _getCommonChildElementPropertyNames(iDocumentElement element, string collectionName, string childElementName)
        {
            try
            {
                //figure out the Common Layout
                string comLayout = ConnectionInformation.ProjectProperties.GetPPC("sbGeneral", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetString("commonLayout", string.Empty);
                //if comLyayout is not empty
                if (!string.IsNullOrEmpty(comLayout))
                {
                    try
                    {
                        //find attriubute to where criteria
                        XElement commPropertyElement = XElement.Parse(comLayout).Elements().Where(x => x.Attribute("propertyName")?.Value == collectionName).First();

                        //if attribute is found
                        if(commPropertyElement != null)
                        {
                            //get the childElement
                            XElement commChildElelment = commPropertyElement.Elements().Where(x => x.Attribute("propertyName")?.Value == childElementName).First();

                            //if element is paragraphElement and paragraphData is valid add textfield names to list
                            ParagraphElement pEle = element as ParagraphElement;
                            // Paragraph data chooses the element kinds by DataType and searches
                            // every descendant of the chosen child, at any depth.
                            if (pEle != null)
                            {
                                ParagraphData pData = pEle.CurrentParagraphData;
                                if (pData == null)
                                    return new List<string>();

                                try
                                {
                                    // DataType decides which element names count. Asset takes
                                    // asset, graphic, audio and video; Location takes
                                    // storyboardlocation and storyboardrange; Package takes
                                    // mediapackage; Number takes number; Boolean takes checkbox;
                                    // Text and any other value take textfield and list. Names are
                                    // lower-cased from XName.ToString(), so matching ignores case.
                                    // Elements without a propertyName attribute are skipped by
                                    // Attributes().
                                    switch (pData.DataType)
                                    {
                                        case DataTypes.Asset:
                                            return commChildElelment.Descendants().Where(x => x.Name.ToString().ToLower() == "asset" || x.Name.ToString().ToLower() == "graphic" || x.Name.ToString().ToLower() == "audio" || x.Name.ToString().ToLower() == "video")
                                                .Attributes("propertyName").Select(i => i.Value).ToList();

                                        case DataTypes.Location:
                                            return commChildElelment.Descendants().Where(x => x.Name.ToString().ToLower() == "storyboardlocation" || x.Name.ToString().ToLower() == "storyboardrange")
                                                .Attributes("propertyName").Select(i => i.Value).ToList();

                                        case DataTypes.Package:
                                            return commChildElelment.Descendants().Where(x => x.Name.ToString().ToLower() == "mediapackage")
                                                .Attributes("propertyName").Select(i => i.Value).ToList();

                                        case DataTypes.Number:
                                            return commChildElelment.Descendants().Where(x => x.Name.ToString().ToLower() == "number")
                                                .Attributes("propertyName").Select(i => i.Value).ToList();

                                        case DataTypes.Boolean:
                                            return commChildElelment.Descendants().Where(x => x.Name.ToString().ToLower() == "checkbox")
                                                .Attributes("propertyName").Select(i => i.Value).ToList();

                                        case DataTypes.Text:
                                        default:
                                            return commChildElelment.Descendants().Where(x => x.Name.ToString().ToLower() == "textfield" || x.Name.ToString().ToLower() == "list")
                                                .Attributes("propertyName").Select(i => i.Value).ToList();
                                    }
                                }
                                catch
                                {
                                    return new List<string>();
                                }
                            }

                            //if element is GraphicElement and GraphicData is valid add textfield names to list
                            GraphicElement gEle = element as GraphicElement;
                            // A graphic element needs only that its graphic data exists. Only
                            // direct graphic children of the chosen child are read, unlike the
                            // descendant search used for paragraphs.
                            if (gEle != null)
                            {
                                //if graphicData is found
                                if (gEle.CurrentGraphicData == null)
                                    return new List<string>();

                                try
                                {
                                    return commChildElelment.Elements().Where(x => x.Name.ToString().ToLower() == "graphic")
                                        .Attributes("propertyName").Select(i => i.Value).ToList();
                                }
                                catch
                                {
                                    return new List<string>();
                                }
                            }

                            //if neither of the above set then return empty
                            return new List<string>();
                        }

                        //if attriubute is not found
                        return new List<string>();
                    }
                    catch
                    {
                        // Covers First finding no collection or no child, and also malformed
                        // commonLayout XML; nothing is logged on this path.
                        return new List<string>();
                    }
                }

                //if comLayout is empty
                return new List<string>();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                return new List<string>();
            }
        }

        /// <summary>
        /// Performs the same collection and child lookup in commonLayout as
        /// _getCommonChildElementPropertyNames. The names come from every textfield, list, number
        /// and checkbox descendant of the child, whatever the element's kind or DataType.
        /// </summary>
        static List<string> _getCommonChildElementWherePropertyNames(iDocumentElement element, string collectionName, string childElementName)
        {
            // A null or empty collection name returns before the project properties are read.
            if (string.IsNullOrEmpty(collectionName))
                return new List<string>();

            try
            {
                //figure out the Common Layout
                string comLayout = ConnectionInformation.ProjectProperties.GetPPC("sbGeneral", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetString("commonLayout", string.Empty);
                //if comLyayout is not empty
                if (!string.IsNullOrEmpty(comLayout))
                {
                    //find attriubute to where criteria
                    XElement commPropertyElement = XElement.Parse(comLayout).Elements().Where(x => x.Attribute("propertyName")?.Value == collectionName).First();

                    //if attribute is found
                    if (commPropertyElement != null)
                    {
                        // First throws when no collection or no child matches. There is no inner
                        // catch here, so the outer catch logs the exception before returning an
                        // empty list.
                        return commPropertyElement.Elements().Where(x => x.Attribute("propertyName")?.Value == childElementName).First().Descendants().Where(x => x.Name.ToString().ToLower() == "textfield" || x.Name.ToString().ToLower() == "list" || x.Name.ToString().ToLower() == "number" || x.Name.ToString().ToLower() == "checkbox")
                                .Attributes("propertyName").Select(i => i.Value).ToList();
                    }
                }

                return new List<string>();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                return new List<string>();
            }
        }

        /// <summary>
        /// Reads the active template's storyboard layout and picks the sequencers that match the
        /// query's ElementType. It returns the propertyName values found inside the first sequencer
        /// item whose propertyName equals the query's ChildElementName. Paragraph and graphic
        /// elements take separate branches; any other element gives an empty list.
        /// </summary>
        static List<string> _getChildPropertyNames(iDocumentElement element)
        {
            try
            {
                //figureout what storyboard type it is and the layout is
                Impression.Persistence.PersistedPropertiesCollection ProjectProperties = ConnectionInformation.ProjectProperties;
                if(ProjectVariables.ActiveDocumentTemplate == null)
                    return new List<string>();
                string storyboardType = ProjectVariables.ActiveDocumentTemplate.StoryboardType;
                string spLayout = ProjectProperties.GetPPC("templates", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetPPC(storyboardType, new Impression.Persistence.PersistedPropertiesCollection("properties")).GetString("Layout", string.Empty);

                //if layout is not emty and is valid
                if (!string.IsNullOrEmpty(spLayout))
                {
                    //if element is ParagraphElement and ParagraphData is valid -> get all attributes with given name from sequenceritems
                    ParagraphElement pEle = element as ParagraphElement;
                    if (pEle != null)
                    {
                        ParagraphData pData = pEle.CurrentParagraphData;
                        if (pData == null)
                            return new List<string>();

                        //find list of sequencer with the given element type within parents
                        IEnumerable<XElement> sequencerList;
                        // With a null ElementType every top-level sequencer is searched; otherwise
                        // only those whose elementType attribute equals it exactly, case included.
                        // An empty ElementType takes the filtered path, so it matches only
                        // sequencers whose elementType attribute is itself empty. Malformed XML
                        // throws at Parse and ends in the outer catch, which logs e.Message.
                        if (pData.PropertyQuery?.ElementType == null)
                        {
                            sequencerList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer"));
                        }
                        else
                        {
                            sequencerList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer") && x.Attribute("elementType")?.Value == (pData.PropertyQuery.ElementType ?? ""));
                        }

                        //if sequencer is not null
                        if (sequencerList != null)
                        {
                            List<string> tempPropList = new List<string>();

                            // The inner loop returns at the first matching item, searching the
                            // direct children of each sequencer in document order, so later
                            // matches are ignored. The item filter reads propertyName without a
                            // null check and reads PropertyQuery.ChildElementName. So an item
                            // without that attribute, or a null PropertyQuery, throws during
                            // enumeration, which is outside the inner try, and reaches the outer
                            // catch.
                            foreach (var item in sequencerList)
                            {
                                //find list of the given property type within sequencer
                                foreach (XElement node in item.Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequenceritem") && x.Attribute("propertyName").Value == pData.PropertyQuery.ChildElementName))
                                {
                                    try
                                    {
                                        // Uses the same DataType mapping as
                                        // _getCommonChildElementPropertyNames, applied to all
                                        // descendants of the matched item.
                                        switch (pData.DataType)
                                        {
                                            case DataTypes.Asset:
                                                return node.Descendants().Where(x => x.Name.ToString().ToLower() == "asset" || x.Name.ToString().ToLower() == "graphic" || x.Name.ToString().ToLower() == "audio" || x.Name.ToString().ToLower() == "video")
                                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                                            case DataTypes.Location:
                                                return node.Descendants().Where(x => x.Name.ToString().ToLower() == "storyboardlocation" || x.Name.ToString().ToLower() == "storyboardrange")
                                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                                            case DataTypes.Package:
                                                return node.Descendants().Where(x => x.Name.ToString().ToLower() == "mediapackage")
                                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                                            case DataTypes.Number:
                                                return node.Descendants().Where(x => x.Name.ToString().ToLower() == "number")
                                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                                            case DataTypes.Boolean:
                                                return node.Descendants().Where(x => x.Name.ToString().ToLower() == "checkbox")
                                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                                            case DataTypes.Text:
                                            default:
                                                return node.Descendants().Where(x => x.Name.ToString().ToLower() == "textfield" || x.Name.ToString().ToLower() == "list")
                                                    .Attributes("propertyName").Select(i => i.Value).ToList();
                                        }
                                    }
                                    catch
                                    {
                                        return new List<string>();
                                    }
                                }
                            }

                            // Reached only when no item matched, so tempPropList is still the
                            // empty list created above.
                            if (tempPropList != null)
                                return tempPropList;
                            return new List<string>();
                        }

                        return new List<string>();
                    }


                    //if element is GraphicElement and GraphicData is valid -> get all attributes with given name from sequenceritems
                    GraphicElement gEle = element as GraphicElement;
                    if (gEle != null)
                    {
                        GraphicData gData = gEle.CurrentGraphicData;
                        if (gData == null)
                            return new List<string>();

                        //find list of sequencer with the given element type within parents
                        IEnumerable<XElement> sequencerList;
                        // Applies the same ElementType rule as the paragraph branch, using the
                        // graphic data's PropertyQuery.
                        if (gData.PropertyQuery?.ElementType == null)
                        {
                            sequencerList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer"));
                        }
                        else
                        {
                            sequencerList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer") && x.Attribute("elementType")?.Value == (gData.PropertyQuery.ElementType ?? ""));
                        }

                        //if sequencer is not null
                        if (sequencerList != null)
                        {
                            List<string> tempPropList = new List<string>();

                            // Unlike the paragraph branch, sequencer items are found at any depth
                            // through Descendants. The first match returns the propertyName values
                            // of its graphic descendants.
                            foreach (var item in sequencerList)
                            {
                                //find list of the given property type within sequencer
                                foreach (XElement node in item.Descendants().Where(x => x.Name.ToString().ToLower().EndsWith("sequenceritem") && x.Attribute("propertyName").Value == gData.PropertyQuery.ChildElementName))
                                {
                                    try
                                    {
                                        return node.Descendants().Where(x => x.Name.ToString().ToLower() == "graphic")
                                            .Attributes("propertyName").Select(i => i.Value).ToList();
                                    }
                                    catch
                                    {
                                        return new List<string>();
                                    }
                                }
                            }

                            // When no item matched, the list becomes [""]. GetChildPropertyNames
                            // sees it as non-empty and adds another blank in front.
                            tempPropList.Insert(0, "");

                            if (tempPropList != null)
                                return tempPropList;
                            return new List<string>();
                        }
                        else
                            return new List<string>();
                    }

                    return new List<string>();
                }

                return new List<string>();
            }
            catch (Exception e)
            {
                // Logs only the exception message, not the stack trace.
                Console.WriteLine(e.Message);
                return new List<string>();
            }
        }

        /// <summary>
        /// Uses the same sequencer and item lookup as _getChildPropertyNames, but always collects
        /// textfield, list, number and checkbox descendants, whatever the DataType. When several
        /// items match, paragraphs return the first match and graphics return the last.
        /// </summary>
        static List<string> _getChildWherePropertyNames(iDocumentElement element)
        {
            try
            {
                //figureout what storyboard type it is and the layout is
                Impression.Persistence.PersistedPropertiesCollection ProjectProperties = ConnectionInformation.ProjectProperties;
                if (ProjectVariables.ActiveDocumentTemplate == null)
                    return new List<string>();
                string storyboardType = ProjectVariables.ActiveDocumentTemplate.StoryboardType;
                string spLayout = ProjectProperties.GetPPC("templates", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetPPC(storyboardType, new Impression.Persistence.PersistedPropertiesCollection("properties")).GetString("Layout", string.Empty);

                //if layout is not emty and is valid
                if (!string.IsNullOrEmpty(spLayout))
                {
                    //if element is ParagraphElement and ParagraphData is valid -> get all attributes with given name from sequenceritems
                    ParagraphElement pEle = element as ParagraphElement;
                    if (pEle != null)
                    {
                        ParagraphData pData = pEle.CurrentParagraphData;
                        if (pData == null)
                            return new List<string>();

                        //find list of sequencer with the given element type within parents
                        IEnumerable<XElement> sequencerList;
                        if (pData.PropertyQuery?.ElementType == null)
                        {
                            sequencerList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer"));
                        }
                        else
                        {
                            sequencerList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer") && x.Attribute("elementType")?.Value == (pData.PropertyQuery.ElementType ?? ""));
                        }

                        //if sequencer is not null
                        if (sequencerList != null)
                        {
                            List<string> tempPropList = new List<string>();

                            foreach (var item in sequencerList)
                            {
                                //find list of the given property type within sequencer
                                foreach (XElement node in item.Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequenceritem") && x.Attribute("propertyName").Value == pData.PropertyQuery.ChildElementName))
                                {
                                    // Returns at the first matching direct-child item. No blank is
                                    // added here; GetChildWherePropertyNames adds it.
                                    return node.Descendants().Where(x => x.Name.ToString().ToLower() == "textfield" || x.Name.ToString().ToLower() == "list" || x.Name.ToString().ToLower() == "number" || x.Name.ToString().ToLower() == "checkbox")
                                        .Attributes("propertyName").Select(i => i.Value).ToList();
                                }
                            }

                            if (tempPropList != null)
                                return tempPropList;
                            return new List<string>();
                        }
                        else
                            return new List<string>();
                    }


                    //if element is GraphicElement and GraphicData is valid -> get all attributes with given name from GraphicData
                    GraphicElement gEle = element as GraphicElement;
                    if (gEle != null)
                    {
                        GraphicData gData = gEle.CurrentGraphicData;
                        if (gData == null)
                            return new List<string>();

                        //find list of sequencer with the given element type within parents
                        IEnumerable<XElement> sequencerList;
                        if (gData.PropertyQuery?.ElementType == null)
                        {
                            sequencerList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer"));
                        }
                        else
                        {
                            sequencerList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer") && x.Attribute("elementType")?.Value == (gData.PropertyQuery.ElementType ?? ""));
                        }

                        //if sequencer is not null
                        if (sequencerList != null)
                        {
                            List<string> tempPropList = new List<string>();

                            foreach (var item in sequencerList)
                            {
                                //find list of the given property type within sequencer
                                foreach (XElement node in item.Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequenceritem") && x.Attribute("propertyName").Value == gData.PropertyQuery.ChildElementName))
                                {
                                    // Overwrites tempPropList on every match. Example: if two
                                    // sequencers each hold an item named after ChildElementName,
                                    // only the names under the later one are returned.
                                    tempPropList = node.Descendants().Where(x => x.Name.ToString().ToLower() == "textfield" || x.Name.ToString().ToLower() == "list" || x.Name.ToString().ToLower() == "number" || x.Name.ToString().ToLower() == "checkbox")
                                        .Attributes("propertyName").Select(i => i.Value).ToList();
                                }
                            }

                            // With no match this is the empty list created before the loop.
                            if (tempPropList != null)
                                return tempPropList;
                            return new List<string>();
                        }
                        else
                            return new List<string>();
                    }

                    return new List<string>();
                }

                return new List<string>();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return new List<string>();
            }
        }

        /// <summary>
        /// Reads Canvas, then Actions, from the project properties and picks the action named by
        /// the query's ActionType. It parses that action's "layout" string and returns propertyName
        /// values. Paragraphs are filtered by DataType; graphics take only the direct graphic
        /// children of the layout root. A missing or empty ActionType returns an empty list before
        /// any layout is read.
        /// </summary>
        static List<string> _getActionPropertyNames(iDocumentElement element)
        {
            try
            {
                //get actions PPC
                Impression.Persistence.PersistedPropertiesCollection actions = ConnectionInformation.ProjectProperties.GetPPC("Canvas", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetPPC("Actions", new Impression.Persistence.PersistedPropertiesCollection("properties"));

                //if element is ParagraphElement and ParagraphData is valid -> get all attributes with given name from actions
                ParagraphElement pEle = element as ParagraphElement;
                if (pEle != null)
                {
                    ParagraphData pData = pEle.CurrentParagraphData;
                    if (pData == null)
                        return new List<string>();

                    //if element and its parpertyQuery is valid
                    if (pData.PropertyQuery?.ActionType == null || string.IsNullOrEmpty(pData.PropertyQuery.ActionType))
                        return new List<string>();

                    //get the layout from the given action
                    string actLayout = actions.GetPPC(pData.PropertyQuery.ActionType, new Impression.Persistence.PersistedPropertiesCollection("properties")).GetString("layout", string.Empty);

                    //if layout is not emty and is valid
                    if (!string.IsNullOrEmpty(actLayout))
                    {
                        // Parsed outside any inner try, so malformed action XML goes to the outer
                        // catch, which logs it. The graphic branch below has its own catch that
                        // logs nothing.
                        XElement layoutElement = XElement.Parse(actLayout);

                        // Uses the same DataType mapping as the other methods, searching the whole
                        // action layout at any depth.
                        switch (pData.DataType)
                        {
                            case DataTypes.Asset:
                                return layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "asset" || x.Name.ToString().ToLower() == "graphic" || x.Name.ToString().ToLower() == "audio" || x.Name.ToString().ToLower() == "video")
                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                            case DataTypes.Location:
                                return layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "storyboardlocation" || x.Name.ToString().ToLower() == "storyboardrange")
                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                            case DataTypes.Package:
                                return layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "mediapackage")
                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                            case DataTypes.Number:
                                return layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "number")
                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                            case DataTypes.Boolean:
                                return layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "checkbox")
                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                            case DataTypes.Text:
                            default:
                                return layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "textfield" || x.Name.ToString().ToLower() == "list")
                                    .Attributes("propertyName").Select(i => i.Value).ToList();
                        }
                    }
                    else
                        return new List<string>();
                }


                //if element is GraphicElement and GraphicData is valid -> get all attributes with given name from actions
                GraphicElement gEle = element as GraphicElement;
                // A graphic element passes through the same data and ActionType checks as a
                // paragraph, but reads only graphic entries.
                if (gEle != null)
                {
                    GraphicData gData = gEle.CurrentGraphicData;
                    if (gData == null)
                        return new List<string>();

                    //if element and its parpertyQuery is valid
                    if (gData.PropertyQuery?.ActionType == null || string.IsNullOrEmpty(gData.PropertyQuery.ActionType))
                        return new List<string>();

                    //get the layout from the given action
                    string actLayout = actions.GetPPC(gData.PropertyQuery.ActionType, new Impression.Persistence.PersistedPropertiesCollection("properties")).GetString("layout", string.Empty);

                    //if layout is not emty and is valid
                    if (!string.IsNullOrEmpty(actLayout))
                    {
                        try
                        {
                            // Only direct graphic children of the action layout root count;
                            // graphics nested deeper are not listed.
                            return XElement.Parse(actLayout).Elements().Where(x => x.Name.ToString().ToLower() == "graphic")
                                .Attributes("propertyName").Select(i => i.Value).ToList();
                        }
                        catch
                        {
                            return new List<string>();
                        }
                    }
                    else
                    {
                        return new List<string>();
                    }
                }

                return new List<string>();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                return new List<string>();
            }
        }

        /// <summary>
        /// Uses the same action lookup as _getActionPropertyNames. Paragraph and graphic elements
        /// alike collect the textfield, list, number and checkbox descendants of the action layout,
        /// so the result does not depend on DataType or element kind.
        /// </summary>
        static List<string> _getActionWherePropertyNames(iDocumentElement element)
        {
            try
            {
                //get actions PPC
                Impression.Persistence.PersistedPropertiesCollection actions = ConnectionInformation.ProjectProperties.GetPPC("Canvas", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetPPC("Actions", new Impression.Persistence.PersistedPropertiesCollection("properties"));

                //if element is ParagraphElement and ParagraphData is valid -> get all attributes with given name from actions
                ParagraphElement pEle = element as ParagraphElement;
                if (pEle != null)
                {
                    ParagraphData pData = pEle.CurrentParagraphData;
                    if (pData == null)
                        return new List<string>();

                    //if element and its parpertyQuery is valid
                    if (pData.PropertyQuery?.ActionType == null || string.IsNullOrEmpty(pData.PropertyQuery.ActionType))
                        return new List<string>();

                    //get the layout from the given action
                    string actLayout = actions.GetPPC(pData.PropertyQuery.ActionType, new Impression.Persistence.PersistedPropertiesCollection("properties")).GetString("layout", string.Empty);

                    //if layout is not emty and is valid
                    if (!string.IsNullOrEmpty(actLayout))
                    {
                        // Malformed action XML is not caught here; the outer catch logs it and
                        // returns an empty list.
                        return XElement.Parse(actLayout).Descendants().Where(x => x.Name.ToString().ToLower() == "textfield" || x.Name.ToString().ToLower() == "list" || x.Name.ToString().ToLower() == "number" || x.Name.ToString().ToLower() == "checkbox")
                            .Attributes("propertyName").Select(i => i.Value).ToList();
                    }
                    else
                        return new List<string>();
                }


                //if element is GraphicElement and GraphicData is valid -> get all attributes with given name from actions
                GraphicElement gEle = element as GraphicElement;
                if (gEle != null)
                {
                    GraphicData gData = gEle.CurrentGraphicData;
                    if (gData == null)
                        return new List<string>();

                    //if element and its parpertyQuery is valid
                    if (gData.PropertyQuery?.ActionType == null || string.IsNullOrEmpty(gData.PropertyQuery.ActionType))
                        return new List<string>();

                    //get the layout from the given action
                    string actLayout = actions.GetPPC(gData.PropertyQuery.ActionType, new Impression.Persistence.PersistedPropertiesCollection("properties")).GetString("layout", string.Empty);

                    //if layout is not emty and is valid
                    if (!string.IsNullOrEmpty(actLayout))
                    {
                        try
                        {
                            // Graphic elements get the same four kinds as paragraphs here, not
                            // only graphic entries.
                            return XElement.Parse(actLayout).Descendants().Where(x => x.Name.ToString().ToLower() == "textfield" || x.Name.ToString().ToLower() == "list" || x.Name.ToString().ToLower() == "number" || x.Name.ToString().ToLower() == "checkbox")
                                .Attributes("propertyName").Select(i => i.Value).ToList();
                        }
                        catch
                        {
                            return new List<string>();
                        }
                    }
                    {
                        // Reached only when the action layout string is empty, because both the
                        // try and the catch above return.
                        return new List<string>();
                    }
                }

                return new List<string>();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                return new List<string>();
            }
        }

        /// <summary>
        /// Lists the propertyName values of top-level commonLayout elements named sequencer,
        /// audiosequencer, videosequencer or timesequencer, in any case, with a blank first. Unlike
        /// the EndsWith checks used on storyboard layouts, other names ending in "sequencer" are
        /// left out.
        /// </summary>
        static List<string> _getCommonChildElementCollections()
        {
            try
            {
                //figure out the Common Layout
                string comLayout = ConnectionInformation.ProjectProperties.GetPPC("sbGeneral", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetString("commonLayout", string.Empty);
                //if comLyayout is not empty
                if (!string.IsNullOrEmpty(comLayout))
                {
                    try
                    {
                        List<string> tempList = XElement.Parse(comLayout).Elements().Where(x => x.Name.ToString().ToLower() == "sequencer" || x.Name.ToString().ToLower() == "audiosequencer" || x.Name.ToString().ToLower() == "videosequencer" || x.Name.ToString().ToLower() == "timesequencer")
                            .Attributes("propertyName").Select(i => i.Value).ToList();
                        // The blank goes in even when no collection was found, so a parsed layout
                        // without matching children gives [""].
                        tempList.Insert(0, "");
                        if (tempList == null) tempList = new List<string>();
                        return tempList;
                    }
                    catch
                    {
                        return new List<string>();
                    }
                }

                //if comLayout is empty
                return new List<string>();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                return new List<string>();
            }
        }

        /// <summary>
        /// Finds the first top-level commonLayout element whose propertyName equals collectionName
        /// and lists the propertyName values of its sequencer items, with a blank at index 0. A
        /// collectionName that matches nothing makes First throw; the inner catch turns that into
        /// an empty list with no blank.
        /// </summary>
        static List<string> _getChildElementNames(iDocumentElement element, string collectionName)
        {
            try
            {
                //figure out the Common Layout
                string comLayout = ConnectionInformation.ProjectProperties.GetPPC("sbGeneral", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetString("commonLayout", string.Empty);
                //if comLyayout is not empty
                if (!string.IsNullOrEmpty(comLayout))
                {
                    try
                    {
                        //find attriubute to where criteria
                        XElement commPropertyElement = XElement.Parse(comLayout).Elements().Where(x => x.Attribute("propertyName")?.Value == collectionName).First();

                        //if attribute is found
                        if (commPropertyElement != null)
                        {
                            // Only direct children whose name is exactly sequenceritem, in any
                            // case, are listed; nested items and names such as
                            // "AudioSequencerItem" are not.
                            List<string> tempList = commPropertyElement.Elements().Where(x => x.Name.ToString().ToLower() == "sequenceritem")
                                .Attributes("propertyName").Select(i => i.Value).ToList();
                            tempList.Insert(0, "");
                            if (tempList != null) return tempList;
                            return new List<string>();
                        }

                        //if attriubute is not found
                        return new List<string>();
                    }
                    catch
                    {
                        return new List<string>();
                    }
                }

                //if comLayout is empty
                return new List<string>();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                return new List<string>();
            }
        }

        /// <summary>
        /// Gathers the propertyName of every direct sequencer item across all matching storyboard
        /// sequencers, in document order and with duplicates kept, behind a blank. Example: two
        /// matching sequencers holding items A, B and then C give ["", "A", "B", "C"].
        /// </summary>
        static List<string> _getChildren(iDocumentElement element)
        {
            try
            {
                //figureout what storyboard type it is and the layout is
                Impression.Persistence.PersistedPropertiesCollection ProjectProperties = ConnectionInformation.ProjectProperties;
                if (ProjectVariables.ActiveDocumentTemplate == null)
                    return new List<string>();
                string storyboardType = ProjectVariables.ActiveDocumentTemplate.StoryboardType;
                string spLayout = ProjectProperties.GetPPC("templates", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetPPC(storyboardType, new Impression.Persistence.PersistedPropertiesCollection("properties")).GetString("Layout", string.Empty);

                //if layout is not emty and is valid
                if (!string.IsNullOrEmpty(spLayout))
                {
                    try
                    {
                        //if element is ParagraphElement and ParagraphData is valid -> get all attributes with given name from actions
                        ParagraphElement pEle = element as ParagraphElement;
                        if (pEle != null)
                        {
                            ParagraphData pData = pEle.CurrentParagraphData;
                            if (pData == null)
                                return new List<string>();

                            //find list of sequencer with the given element type within parents
                            IEnumerable<XElement> sequencerList;
                            // Here a null or empty ElementType both mean "search every sequencer",
                            // unlike _getChildPropertyNames, where only null does.
                            if (pData.PropertyQuery?.ElementType == null || string.IsNullOrEmpty(pData.PropertyQuery.ElementType))
                            {
                                sequencerList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer"));
                            }
                            else
                            {
                                sequencerList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer") && x.Attribute("elementType")?.Value == (pData.PropertyQuery?.ElementType ?? ""));
                            }

                            //if sequencer is not null
                            if (sequencerList != null)
                            {
                                List<string> tempList = new List<string>();

                                //find list of the given property type within sequencer
                                foreach (XElement node in sequencerList)
                                {
                                    // Uses EndsWith, so names such as "AudioSequencerItem" count
                                    // too. Items without propertyName are skipped rather than
                                    // throwing, because Attributes() is used instead of
                                    // Attribute().Value.
                                    tempList.AddRange(node.Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequenceritem"))
                                        .Attributes("propertyName").Select(i => i.Value).ToList());
                                }

                                // The blank is added even when no sequencer or item matched, so
                                // the result is at least [""].
                                tempList.Insert(0, "");

                                if (tempList != null)
                                    return tempList;
                                return new List<string>();
                            }

                            return new List<string>();
                        }


                        //if element is GraphicElement and GraphicData is valid -> get all attributes with given name from actions
                        GraphicElement gEle = element as GraphicElement;
                        if (gEle != null)
                        {
                            GraphicData gData = gEle.CurrentGraphicData;
                            if (gData == null)
                                return new List<string>();

                            //find list of sequencer with the given element type within parents
                            IEnumerable<XElement> sequencerList;
                            // Applies the same ElementType rule as the paragraph branch, so both
                            // kinds of element give the same list for the same query.
                            if (gData.PropertyQuery?.ElementType == null || string.IsNullOrEmpty(gData.PropertyQuery.ElementType))
                            {
                                sequencerList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer"));
                            }
                            else
                            {
                                sequencerList = XElement.Parse(spLayout).Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequencer") && x.Attribute("elementType")?.Value == (gData.PropertyQuery?.ElementType ?? ""));
                            }

                            //if sequencer is not null
                            if (sequencerList != null)
                            {
                                List<string> tempList = new List<string>();

                                //find list of the given property type within sequencer
                                foreach (XElement node in sequencerList)
                                {
                                    tempList.AddRange(node.Elements().Where(x => x.Name.ToString().ToLower().EndsWith("sequenceritem"))
                                        .Attributes("propertyName").Select(i => i.Value).ToList());
                                }

                                tempList.Insert(0, "");

                                if (tempList != null)
                                    return tempList;
                                return new List<string>();
                            }
                            else
                                return new List<string>();
                        }

                        return new List<string>();
                    }
                    catch
                    {
                        return new List<string>();
                    }
                }

                return new List<string>();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                return new List<string>();
            }
        }

        /// <summary>
        /// Returns the property names of the Canvas/Actions collection, the same collection the
        /// action methods index by ActionType, with a blank first when there is at least one.
        /// </summary>
        static List<string> _getCanvasActions(iDocumentElement element)
        {
            try
            {
                List<string> cList = new List<string>();

                //get actions PPC
                Impression.Persistence.PersistedPropertiesCollection actions = ConnectionInformation.ProjectProperties.GetPPC("Canvas", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetPPC("Actions", new Impression.Persistence.PersistedPropertiesCollection("properties"));
                // The null-conditional check covers both a null actions collection and null
                // PropertyNames. Either case leaves cList empty, and no blank is added.
                if (actions?.PropertyNames != null)
                {
                    cList = actions.PropertyNames.ToList();
                }

                if (cList == null)
                    cList = new List<string>();
                else if (cList.Count > 0)
                {
                    cList.Insert(0, "");
                }

                return cList;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                return new List<string>();
            }
        }

        /// <summary>
        /// Chooses the layout by the data's PropertyType. Lesson reads the lesson template's
        /// Layout, and Storyboard reads the active template's Layout; any other PropertyType
        /// returns an empty list. Each path that builds from a layout stores its list in
        /// _storyboardProps as it returns. Failures return a new empty list and leave the cache
        /// untouched.
        /// </summary>
        static List<string> _getStoryboardProperties(iDocumentElement element)
        {
            try
            {
                //if no template is assigned return empty
                if (ProjectVariables.ActiveDocumentTemplate == null)
                    return new List<string>();

                Impression.Persistence.PersistedPropertiesCollection ProjectProperties = ConnectionInformation.ProjectProperties;

                //if element is ParagraphElement and ParagraphData is valid -> get all attributes with given name
                ParagraphElement pEle = element as ParagraphElement;
                if (pEle != null)
                {
                    ParagraphData pData = pEle.CurrentParagraphData;
                    if (pData == null)
                        return new List<string>();

                    switch (pData.PropertyType)
                    {
                        case PropertyTypes.Lesson:
                            //get appropriate layouts
                            Impression.Persistence.PersistedPropertiesCollection lesson = ProjectProperties.GetPPC("lesson", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetPPC("template", new Impression.Persistence.PersistedPropertiesCollection("properties"));//templates template assigned to lessons
                            // Classification settings are read from their own top-level
                            // collection, separate from the lesson template, and matter only in
                            // the Text case.
                            Impression.Persistence.PersistedPropertiesCollection classification = ProjectProperties.GetPPC("classification", new Impression.Persistence.PersistedPropertiesCollection("properties"));

                            string lessonLayout = lesson.GetString("Layout", string.Empty);

                            //if layout is not emty and is valid
                            if (!string.IsNullOrEmpty(lessonLayout))
                            {
                                try
                                {
                                    // Malformed lesson XML throws here and is turned into an empty
                                    // list by the catch below, without logging.
                                    XElement combinedLayout = XElement.Parse(lessonLayout);

                                    switch (pData.DataType)
                                    {
                                        case DataTypes.Asset:
                                            // Uses the same DataType mapping as the other methods
                                            // over the whole lesson layout; the assignment stores
                                            // the list as the storyboard cache.
                                            return _storyboardProps = combinedLayout.Descendants().Where(x => x.Name.ToString().ToLower() == "asset" || x.Name.ToString().ToLower() == "graphic" || x.Name.ToString().ToLower() == "audio" || x.Name.ToString().ToLower() == "video")
                                                .Attributes("propertyName").Select(i => i.Value).ToList();

                                        case DataTypes.Location:
                                            return _storyboardProps = combinedLayout.Descendants().Where(x => x.Name.ToString().ToLower() == "storyboardlocation" || x.Name.ToString().ToLower() == "storyboardrange")
                                                .Attributes("propertyName").Select(i => i.Value).ToList();

                                        case DataTypes.Package:
                                            return _storyboardProps = combinedLayout.Descendants().Where(x => x.Name.ToString().ToLower() == "mediapackage")
                                                .Attributes("propertyName").Select(i => i.Value).ToList();

                                        case DataTypes.Number:
                                            return _storyboardProps = combinedLayout.Descendants().Where(x => x.Name.ToString().ToLower() == "number")
                                                .Attributes("propertyName").Select(i => i.Value).ToList();

                                        case DataTypes.Boolean:
                                            return _storyboardProps = combinedLayout.Descendants().Where(x => x.Name.ToString().ToLower() == "checkbox")
                                                .Attributes("propertyName").Select(i => i.Value).ToList();

                                        case DataTypes.Text:
                                        default:
                                            List<string> tempList = combinedLayout.Descendants().Where(x => x.Name.ToString().ToLower() == "textfield" || x.Name.ToString().ToLower() == "list")
                                                .Attributes("propertyName").Select(i => i.Value).ToList();

                                            // For Text and any unlisted DataType, "Classification"
                                            // is appended after the layout's names when
                                            // SupportsClassification is true.
                                            if (classification.GetBoolean("SupportsClassification", false)) tempList.Add("Classification");
                                            return _storyboardProps = tempList;
                                    }
                                }
                                catch
                                {
                                    return new List<string>();
                                }
                            }

                            return new List<string>();

                        case PropertyTypes.Storyboard:
                            if(ProjectVariables.ActiveDocumentTemplate != null)
                            {
                                string storyboardType = ProjectVariables.ActiveDocumentTemplate.StoryboardType;
                                Impression.Persistence.PersistedPropertiesCollection template = ProjectProperties.GetPPC("templates", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetPPC(storyboardType, new Impression.Persistence.PersistedPropertiesCollection("properties"));
                                Impression.Persistence.PersistedPropertiesCollection sbGeneral = ProjectProperties.GetPPC("sbGeneral", new Impression.Persistence.PersistedPropertiesCollection("properties"));
                                string spLayout = template.GetString("Layout", string.Empty);

                                //if layout is not emty and is valid
                                if (!string.IsNullOrEmpty(spLayout))
                                {
                                    try
                                    {
                                        // The "category" attribute tested below is read from the
                                        // layout root only, not from nested elements.
                                        XElement layoutElement = XElement.Parse(spLayout);
                                        switch (pData.DataType)
                                        {
                                            case DataTypes.Asset:
                                                List<string> assetList = layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "asset" || x.Name.ToString().ToLower() == "graphic" || x.Name.ToString().ToLower() == "audio" || x.Name.ToString().ToLower() == "video")
                                                                                .Attributes("propertyName").Select(i => i.Value).ToList();
                                                if (assetList == null)
                                                    assetList = new List<string>();

                                                // Narration names are added only when the root's
                                                // category is "question", in any case, and
                                                // SupportsRemedMessageNarration is true. Then
                                                // SupportsRemedCustomMessages adds the correct and
                                                // incorrect pair, and
                                                // SupportsRemedExtendedCustomMessages adds
                                                // RemedNarrationSomeCorrect on its own. Example:
                                                // with the narration and extended flags set but not
                                                // the custom flag, only RemedNarrationSomeCorrect is
                                                // appended.
                                                if (layoutElement.Attribute("category") != null)
                                                {
                                                    //add additional question props
                                                    if( layoutElement.Attribute("category").Value?.ToLower() == "question" && sbGeneral.GetBoolean("SupportsRemedMessageNarration", false))
                                                    {
                                                        if (sbGeneral.GetBoolean("SupportsRemedCustomMessages", false))
                                                        {
                                                            assetList.Add("RemedNarrationCorrect");
                                                            assetList.Add("RemedNarrationIncorrect");
                                                        }

                                                        if (sbGeneral.GetBoolean("SupportsRemedExtendedCustomMessages", false))
                                                            assetList.Add("RemedNarrationSomeCorrect");

                                                    }

                                                }

                                                return _storyboardProps = assetList;

                                            case DataTypes.Location:
                                                List<string> locationList = layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "storyboardlocation" || x.Name.ToString().ToLower() == "storyboardrange")
                                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                                                // RemediationRange is appended to question layouts
                                                // when SupportsRemedStoryboardRange is set, after
                                                // the layout's own location names.
                                                if (layoutElement.Attribute("category") != null)
                                                {
                                                    //add additional question props
                                                    if (layoutElement.Attribute("category").Value?.ToLower() == "question" && sbGeneral.GetBoolean("SupportsRemedStoryboardRange", false))
                                                    {
                                                        locationList.Add("RemediationRange");
                                                    }

                                                }
                                                return _storyboardProps = locationList;

                                            case DataTypes.Package:
                                                return _storyboardProps = layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "mediapackage")
                                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                                            case DataTypes.Number:
                                                return _storyboardProps = layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "number")
                                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                                            case DataTypes.Boolean:
                                                return _storyboardProps = layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "checkbox")
                                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                                            case DataTypes.Text:
                                            default:
                                                List<string> textList = layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "textfield" || x.Name.ToString().ToLower() == "list")
                                                    .Attributes("propertyName").Select(i => i.Value).ToList();

                                                // Text names get the message variants on question
                                                // layouts without the narration flag that the Asset
                                                // case requires. The custom and extended flags are
                                                // each checked on their own.
                                                if (layoutElement.Attribute("category") != null)
                                                {
                                                    //add additional question props
                                                    if (layoutElement.Attribute("category").Value?.ToLower() == "question")
                                                    {
                                                        if (sbGeneral.GetBoolean("SupportsRemedCustomMessages", false))
                                                        {
                                                            textList.Add("RemedMessageCorrect");
                                                            textList.Add("RemedMessageIncorrect");
                                                        }

                                                        if (sbGeneral.GetBoolean("SupportsRemedExtendedCustomMessages", false))
                                                            textList.Add("RemedMessageSomeCorrect");

                                                    }
                                                }

                                                return _storyboardProps = textList;
                                        }
                                    }
                                    catch
                                    {
                                        return new List<string>();
                                    }
                                }

                                return new List<string>();
                            }
                            return new List<string>();

                        default:
                            return new List<string>();
                    }
                }


                //if element is GraphicElement and GraphicData is valid -> get all attributes with given name
                GraphicElement gEle = element as GraphicElement;
                if (gEle != null)
                {
                    GraphicData gData = gEle.CurrentGraphicData;
                    if (gData == null)
                        return new List<string>();

                    switch (gData.PropertyType)
                    {
                        case PropertyTypes.Lesson:
                            //get lesson template
                            Impression.Persistence.PersistedPropertiesCollection lesson = ProjectProperties.GetPPC("lesson", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetPPC("template", new Impression.Persistence.PersistedPropertiesCollection("properties"));//templates template assigned to lessons
                            string layout = lesson.GetString("Layout", string.Empty);

                            //if layout is not emty and is valid
                            if (!string.IsNullOrEmpty(layout))
                            {
                                try
                                {
                                    // Graphic data lists every graphic descendant of the lesson
                                    // layout, whatever the DataType.
                                    return _storyboardProps = XElement.Parse(layout).Descendants().Where(x => x.Name.ToString().ToLower() == "graphic")
                                        .Attributes("propertyName").Select(i => i.Value).ToList();
                                }
                                catch
                                {
                                    return new List<string>();
                                }
                            }

                            return new List<string>();

                        case PropertyTypes.Storyboard:
                            if (ProjectVariables.ActiveDocumentTemplate != null)
                            {
                                string storyboardType = ProjectVariables.ActiveDocumentTemplate.StoryboardType;
                                Impression.Persistence.PersistedPropertiesCollection template = ProjectProperties.GetPPC("templates", new Impression.Persistence.PersistedPropertiesCollection("properties")).GetPPC(storyboardType, new Impression.Persistence.PersistedPropertiesCollection("properties"));
                                Impression.Persistence.PersistedPropertiesCollection sbGeneral = ProjectProperties.GetPPC("sbGeneral", new Impression.Persistence.PersistedPropertiesCollection("properties"));
                                string spLayout = template.GetString("Layout", string.Empty);

                                //if layout is not emty and is valid
                                if (!string.IsNullOrEmpty(spLayout))
                                {
                                    try
                                    {
                                        // Storyboard graphics likewise take every graphic
                                        // descendant of the template layout, at any depth.
                                        return _storyboardProps = XElement.Parse(spLayout).Descendants().Where(x => x.Name.ToString().ToLower() == "graphic")
                                            .Attributes("propertyName").Select(i => i.Value).ToList();
                                    }
                                    catch
                                    {
                                        return new List<string>();
                                    }
                                }

                                return new List<string>();
                            }
                            return new List<string>();

                        default:
                            return new List<string>();
                    }
                }


                //if neither of the above set then return empty
                return new List<string>();
            }
            catch (Exception e)
            {
                // Logs only the message; the caller gets an empty list and the cache is left as it
                // was.
                Console.WriteLine(e.Message);
                return new List<string>();
            }
        }

        /// <summary>
        /// Lists names from the sbGeneral commonLayout. Paragraphs are filtered by DataType, with
        /// some names added; graphics take the layout root's direct graphic children. Results are
        /// stored in _commonProps as they return, while failures return a new empty list without
        /// touching the cache.
        /// </summary>
        static List<string> _getCommonProperties(iDocumentElement element)
        {
            try
            {
                //get the psc from classification
                Impression.Persistence.PersistedPropertiesCollection ProjectProperties = ConnectionInformation.ProjectProperties;
                // Both collections are fetched before the element is checked; classification is
                // used only when the default text names are first built.
                Impression.Persistence.PersistedPropertiesCollection sbGeneral = ProjectProperties.GetPPC("sbGeneral", new Impression.Persistence.PersistedPropertiesCollection("properties"));
                Impression.Persistence.PersistedPropertiesCollection classification = ProjectProperties.GetPPC("classification", new Impression.Persistence.PersistedPropertiesCollection("properties"));

                //figure out the CommonLayout
                string comLayout = sbGeneral.GetString("commonLayout", string.Empty);

                //if element is ParagraphElement and ParagraphData is valid -> get all attributes with given name
                ParagraphElement pEle = element as ParagraphElement;
                if (pEle != null)
                {
                    ParagraphData pData = pEle.CurrentParagraphData;
                    if (pData == null)
                        return new List<string>();

                    //if comLyayout is not empty
                    if (!string.IsNullOrEmpty(comLayout))
                    {
                        try
                        {
                            // Malformed commonLayout throws here and the catch below returns an
                            // empty list without logging.
                            XElement layoutElement = XElement.Parse(comLayout);
                            switch (pData.DataType)
                            {
                                case DataTypes.Asset:
                                    List<string> assetList = layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "asset" || x.Name.ToString().ToLower() == "graphic" || x.Name.ToString().ToLower() == "audio" || x.Name.ToString().ToLower() == "video")
                                        .Attributes("propertyName").Select(i => i.Value).ToList();
                                    // "Background" is always appended, so an Asset result is never
                                    // empty and is kept by the cache check in GetCommonProperties.
                                    assetList.Add("Background");
                                    return _commonProps = assetList;

                                case DataTypes.Location:
                                    return _commonProps = layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "storyboardlocation" || x.Name.ToString().ToLower() == "storyboardrange")
                                            .Attributes("propertyName").Select(i => i.Value).ToList();

                                case DataTypes.Package:
                                    return _commonProps = layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "mediapackage")
                                        .Attributes("propertyName").Select(i => i.Value).ToList();

                                case DataTypes.Number:
                                    return _commonProps = layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "number")
                                        .Attributes("propertyName").Select(i => i.Value).ToList();

                                case DataTypes.Boolean:
                                    return _commonProps = layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "checkbox")
                                        .Attributes("propertyName").Select(i => i.Value).ToList();

                                case DataTypes.Text:
                                default:
                                    // Built only while empty, so the first Text request fixes
                                    // which flag-dependent names appear from then on.
                                    if (_defualtCommonTextProperties.Count == 0)
                                    {
                                        if (sbGeneral.GetBoolean("SupportsStudentText", false))
                                            _defualtCommonTextProperties.Add("StudentText");

                                        if (sbGeneral.GetBoolean("SupportsStudentDirections", false))
                                            _defualtCommonTextProperties.Add("StudentDirections");

                                        if (classification.GetBoolean("SupportsClassification", false))
                                            _defualtCommonTextProperties.Add("Classification");

                                        // "Category" is added whatever the flags, which keeps the
                                        // list non-empty after its first build.
                                        _defualtCommonTextProperties.Add("Category");
                                    }

                                    // Copies the defaults so that appending layout names does not
                                    // grow the shared list. Example: with only SupportsStudentText
                                    // set and layout text fields Title and Notes, the result is
                                    // ["StudentText", "Category", "Title", "Notes"].
                                    List<string> tempList = new List<string>(_defualtCommonTextProperties);
                                    List<string> tempTextList = layoutElement.Descendants().Where(x => x.Name.ToString().ToLower() == "textfield" || x.Name.ToString().ToLower() == "list")
                                        .Attributes("propertyName").Select(i => i.Value).ToList();

                                    if (tempTextList != null)
                                        tempList.AddRange(tempTextList);

                                    return _commonProps = tempList;
                            }
                        }
                        catch
                        {
                            return new List<string>();
                        }
                    }

                    // Reached when commonLayout is empty for a paragraph that has data.
                    return new List<string>();
                }


                //if element is GraphicElement and GraphicData is valid -> get all attributes with given name
                GraphicElement gEle = element as GraphicElement;
                if (gEle != null)
                {
                    //if graphicData is found
                    if (gEle.CurrentGraphicData == null)
                        return new List<string>();

                    //if comLyayout is not empty
                    if (!string.IsNullOrEmpty(comLayout))
                    {
                        try
                        {
                            // Only direct graphic children of the commonLayout root count, not
                            // graphics nested inside collections.
                            return _commonProps = XElement.Parse(comLayout).Elements().Where(x => x.Name.ToString().ToLower() == "graphic")
                                .Attributes("propertyName").Select(i => i.Value).ToList();
                        }
                        catch
                        {
                            return new List<string>();
                        }
                    }

                    return new List<string>();
                }

                return new List<string>();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
                // Logs the full exception text; the cached _commonProps keeps its previous
                // contents.
                return new List<string>();
            }
        }

        #endregion
    }
}
