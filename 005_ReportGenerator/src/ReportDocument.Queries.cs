/*
 * Turns a report query into text by searching a storyboard's element tree, and builds paragraph
 * spacing for Open XML and RTF output. GetTextFromQuery and GetAssetFromQuery share one pipeline.
 * First they pick a collection from the given storyboard, or from ConnectionInformation.Storyboard
 * when none is passed. Then they narrow it by name, display type, action type or element type,
 * apply an optional where filter, and read one property from the element at a 1-based index. The
 * text helper can also join the values of all matches with "<br>". CanvasAction queries read
 * values through the element's GetPPC result instead of the element, and any exception ends in an
 * empty string. The two spacing helpers convert points to twips, one into a SpacingBetweenLines
 * element and one into RTF \sb/\sa control words.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using HtmlAgilityPack;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Xml.Linq;
using A = DocumentFormat.OpenXml.Drawing;
using DW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using Pic = DocumentFormat.OpenXml.Drawing.Pictures;
using System.Net;
using System.Windows.Media;
using System.Text.RegularExpressions;
using Impression.Persistence;

namespace ReportGenerator
{
    public partial class ReportDocument
    {
        // Helper to get data from the query
        private static string GetTextFromQuery(ParagraphData paragraphData, Storyboard storyboard = null)
        {
            // The whole body sits in one try, so a null ParagraphData, a null PropertyQuery, a
            // null name being lowercased or a failed lookup all land in the catch at the end. That
            // catch prints the message and returns "", so callers see the same empty string for
            // "no match" and for "failed".
            try
            {
                // Use provided storyboard or fall back to connection information
                var workingStoryboard = storyboard ?? ConnectionInformation.Storyboard;
                // Nothing can be queried without a storyboard, so the method returns before
                // reading any query field.
                if (workingStoryboard == null)
                    return "";
                // The query fields are copied into locals because the CanvasText block below
                // overwrites several of them (property name, where pair, element type) without
                // touching the query object.
                var propertyType = paragraphData.PropertyType;
                var dataType = paragraphData.DataType;
                // Only the Text data type honours this flag, in both the "*" path and the
                // single-element path.
                var removeRichText = paragraphData.RemoveRichText;
                var propertyQuery = paragraphData.PropertyQuery;
                // A missing index means the first match. Indexes are 1-based, and the text form of
                // this value is tested twice later: against "*" for the join-all path and with
                // int.TryParse for the single-element path.
                var propertyIndex = propertyQuery.PropertyIndex ?? 1;
                var cecName = propertyQuery.ChildElementCollectionName;
                var childElementName = propertyQuery.ChildElementName;
                string propertyName = propertyQuery.PropertyName;
                var whereProperty = propertyQuery.WhereProperty;
                var whereValue = propertyQuery.WhereValue;
                var elementType = propertyQuery.ElementType;
                var canvasElementName = propertyQuery.CanvasElementName;
                var startsWith = propertyQuery.StartsWith;
                // The action type does three jobs: it selects CanvasAction candidates, it is the
                // key passed to GetPPC when reading values, and it becomes the where value for
                // CanvasText.
                var actionType = propertyQuery.ActionType;

                // Default variables for filtering out the childElements
                // Setting the CC to a default value of a new ChildElementCollection, so that when the returned element is found, it is empty
                ChildElementCollection elementCollection = new ChildElementCollection("children");
                // Each path through the three-way selection below assigns this list, so it is
                // never read unassigned.
                List<ChildElement> childElements;
                // Choosing the collection: CommonChildren reads a named collection from the
                // storyboard properties, while Specific and CanvasAction search the storyboard's
                // top-level children. A type handled neither here nor in the CanvasText block
                // keeps the empty default collection, so its element list stays empty and the
                // result is "".
                if (propertyType == PropertyTypes.CommonChildren)
                {
                    // Null is passed as the fallback. If the lookup yields null, the later FindAll
                    // or ToList throws, and the outer catch returns "".
                    elementCollection = workingStoryboard.Properties.GetCEC(cecName, null);
                }
                else if (propertyType == PropertyTypes.Specific || propertyType == PropertyTypes.CanvasAction)
                {
                    // For CanvasAction the element type is set to "canvasElement", but the
                    // element-type narrowing further down runs only for Specific queries.
                    elementType = propertyType == PropertyTypes.CanvasAction ? "canvasElement" : elementType;
                    elementCollection = workingStoryboard.Children;
                }

                // CanvasText replaces parts of the query. It always reads the "Text" property, and
                // its where filter becomes actionType equal to the query's ActionType, so any
                // WhereProperty or WhereValue stored on the query has no effect for this type.
                if (propertyType == PropertyTypes.CanvasText)
                {
                    elementCollection = workingStoryboard.Children;
                    propertyName = "Text";

                    whereProperty = "actionType";
                    whereValue = propertyQuery.ActionType;
                    elementType = "canvasElement";

                    // When a canvas element name is given, candidates match by name, either by
                    // prefix or exactly, ignoring case. Without a name, every canvas element is a
                    // candidate. In all three cases the element's displayType must be "text" in
                    // any casing; a missing displayType reads as "" and excludes the element.
                    if (!string.IsNullOrWhiteSpace(canvasElementName))
                    {
                        // Prefix matching: a name of "Intro" accepts "intro", "Intro2" and
                        // "INTRO_title", provided each one displays text.
                        if (propertyQuery.StartsWith)
                        {
                            childElements =
                                elementCollection.FindAll(
                                    x => x.Name.ToLower().StartsWith(canvasElementName.ToLower()) &&
                                        x.GetString("displayType", "").ToLower() == "text");
                        }
                        else
                        {
                            // Exact matching still ignores case, so "Title" and "TITLE" select the
                            // same elements.
                            childElements =
                                elementCollection.FindAll(
                                    x => x.Name.ToLower() == canvasElementName.ToLower() &&
                                        x.GetString("displayType", "").ToLower() == "text");
                        }
                    }
                    else
                    {
                        // With no name given, the element's own ElementType must be canvaselement,
                        // a check the two name-based branches do not make.
                        childElements =
                            elementCollection.FindAll(
                                x => x.ElementType.ToLower() == "canvaselement" &&
                                    x.GetString("displayType", "").ToLower() == "text");
                    }
                }
                else if (propertyType == PropertyTypes.CanvasAction)
                {
                    // CanvasAction candidates are elements whose "ActionType" string equals the
                    // query's action type, ignoring case. A null action type on the query makes
                    // ToLower throw, and the outer catch turns that into "".
                    childElements =
                        elementCollection.FindAll(
                            x => x.GetString("ActionType", string.Empty).ToLower() == actionType.ToLower());
                }
                else
                {
                    // For the remaining types, a null child element name keeps every element of
                    // the chosen collection. Any other name keeps only the elements whose name
                    // equals it, ignoring case.
                    childElements = childElementName == null
                        ? elementCollection.ToList()
                        : elementCollection.FindAll(x => x.Name.ToLower() == childElementName?.ToLower());
                }

                // Specific queries can narrow further by element type, compared ignoring case. A
                // null or empty element type skips this step.
                if (propertyType == PropertyTypes.Specific && !string.IsNullOrEmpty(elementType))
                {
                    childElements =
                        childElements.FindAll(
                            x => x.ElementType.ToLower() == elementType.ToLower());
                }

                // The where filter runs only when a where property is named. Elements are removed
                // from the list in place, and both loops walk from the end so that a removal does
                // not skip the element that would otherwise slide into the freed slot.
                if (!string.IsNullOrWhiteSpace(whereProperty))
                {
                    // For CanvasAction the compared value comes from the element's GetPPC result
                    // for the action type, not from the element. An element without such a result
                    // is kept unfiltered.
                    if (propertyType == PropertyTypes.CanvasAction)
                    {
                        for (int i = childElements.Count - 1; i >= 0; i--)
                        {
                            ChildElement childElementTemp = childElements[i];
                            try
                            {
                                // Each element is looked up separately because every element
                                // carries its own action-specific data.
                                var ppc = childElementTemp.GetPPC(actionType);

                                if (ppc != null)
                                {
                                    // A fresh object is passed as the fallback, so a value that
                                    // comes back as that placeholder skips every typed case and
                                    // lands in the final else branch.
                                    var whereValueProperty = ppc.GetValue(whereProperty, new object());

                                    // The comparison depends on the runtime type of the stored
                                    // value. Strings ignore case, while ints and doubles compare
                                    // their ToString text exactly against the where value.
                                    if (whereValueProperty is string)
                                    {
                                        // A null where value makes the right side null, which
                                        // never equals a lowercased string, so every string-valued
                                        // element is then removed.
                                        if ((whereValueProperty as string).ToLower() != whereValue?.ToLower())
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else if (whereValueProperty is int)
                                    {
                                        // The comparison is by text, so a stored 7 matches "7" but
                                        // not "007" or "7.0".
                                        if (((int)whereValueProperty).ToString() != whereValue)
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else if (whereValueProperty is double)
                                    {
                                        // double.ToString uses the current culture, so 2.5 matches
                                        // "2.5" only where a period is the decimal separator.
                                        if (((double)whereValueProperty).ToString() != whereValue)
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else if (whereValueProperty is bool)
                                    {
                                        bool whereValueRemove = (bool)whereValueProperty;

                                        // bool.Parse accepts only true or false text in any
                                        // casing. Other text, including null, throws, and the
                                        // catch below removes the element.
                                        if (whereValueRemove != bool.Parse(whereValue))
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else
                                    {
                                        // Any other non-null value, including the placeholder
                                        // object passed above, is removed only when the where
                                        // value parses as true. With "false" or unparsable text
                                        // the element stays. For example, a where value of "true"
                                        // drops elements whose value came back as the placeholder.
                                        if (whereValueProperty != null && bool.TryParse(whereValue, out bool value))
                                        {
                                            if (value)
                                            {
                                                childElements.Remove(childElementTemp);
                                            }
                                        }
                                    }
                                }
                            }
                            catch
                            {
                                // A failure while reading or comparing drops only this element;
                                // the query as a whole continues.
                                childElements.Remove(childElementTemp);
                            }
                        }
                    }
                    else if (propertyType != PropertyTypes.CanvasText || (!string.IsNullOrEmpty(whereValue)))
                    {
                        if (propertyType != PropertyTypes.CanvasGraphic || (!string.IsNullOrEmpty(whereValue)))
                        {
                            for (int i = childElements.Count - 1; i >= 0; i--)
                            {
                                ChildElement childElementTemp = childElements[i];
                                try
                                {
                                    // The rules match the action branch: strings ignore case,
                                    // numbers compare as text, boolean text must parse, and any
                                    // exception removes the element.
                                    var whereValueProperty = childElementTemp.GetValue(whereProperty, new object());

                                    if (whereValueProperty is string)
                                    {
                                        if ((whereValueProperty as string).ToLower() != whereValue?.ToLower())
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else if (whereValueProperty is int)
                                    {
                                        if (((int)whereValueProperty).ToString() != whereValue)
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else if (whereValueProperty is double)
                                    {
                                        if (((double)whereValueProperty).ToString() != whereValue)
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else if (whereValueProperty is bool)
                                    {
                                        bool whereValueRemove = (bool)whereValueProperty;

                                        if (whereValueRemove != bool.Parse(whereValue))
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else
                                    {
                                        if (whereValueProperty != null && bool.TryParse(whereValue, out bool value))
                                        {
                                            if (value)
                                            {
                                                childElements.Remove(childElementTemp);
                                            }
                                        }
                                    }
                                }
                                catch
                                {
                                    childElements.Remove(childElementTemp);
                                }
                            }
                        }
                    }
                }

                // Wildcard property index if set to * then we want to iterate over all entries in the list
                if (propertyIndex.ToString() == "*")
                {
                    // The "*" index returns one value per remaining element, in list order, joined
                    // with "<br>". An empty list gives "". A data type without a case here breaks
                    // out to the integer parse, which fails on "*", so the method returns "".
                    string returnValueWildcard = string.Empty;
                    switch (dataType)
                    {
                        case DataTypes.Text:
                            // Every element adds an entry to the Text join, even an empty one. For
                            // example, "A", a CanvasAction element without a GetPPC result, and
                            // "C" give "A<br><br>C".
                            for (int i = 0; i < childElements.Count; i++)
                            {
                                ChildElement childElement = childElements[i];
                                string returnValue = string.Empty;

                                if (propertyType == PropertyTypes.CanvasAction)
                                {
                                    var ppc = childElement.GetPPC(actionType);

                                    if (ppc != null)
                                    {
                                        // A missing property reads as the empty-string fallback
                                        // instead of null, so the concatenation below never sees
                                        // null.
                                        returnValue = ppc.GetString(propertyName, string.Empty);
                                    }
                                }
                                else
                                {
                                    returnValue = childElement.GetString(propertyName, string.Empty);
                                }

                                // Rich text is stripped from each value before joining, so the
                                // "<br>" separators added afterwards are kept.
                                if (removeRichText)
                                {
                                    returnValue = HtmlUtilities.ConvertToPlainText(returnValue);
                                }

                                // The first position gets no leading separator; every later
                                // position is prefixed with "<br>".
                                if (i == 0)
                                {
                                    returnValueWildcard += returnValue;
                                }
                                else
                                {
                                    returnValueWildcard += "<br>" + returnValue;
                                }
                            }
                            return returnValueWildcard;
                        case DataTypes.Asset:
                            // In the Asset join, an element whose asset lookup returns null is
                            // skipped with continue and adds no entry. A CanvasAction element
                            // without a GetPPC result still adds an empty entry.
                            for (int i = 0; i < childElements.Count; i++)
                            {
                                ChildElement childElement = childElements[i];
                                string returnValue = string.Empty;

                                if (propertyType == PropertyTypes.CanvasAction)
                                {
                                    var ppc = childElement.GetPPC(actionType);

                                    if (ppc != null)
                                    {
                                        var asset = ppc.GetAsset(propertyName);

                                        if (asset == null)
                                        {
                                            continue;
                                        }

                                        // AssetPropertyType chooses the filename, description or
                                        // source. Any other setting leaves the entry empty but
                                        // still joined.
                                        switch (paragraphData.AssetPropertyType)
                                        {
                                            case AssetPropertyTypes.Path:
                                                returnValue = asset.Filename;
                                                break;
                                            case AssetPropertyTypes.Description:
                                                returnValue = asset.Description;
                                                break;
                                            case AssetPropertyTypes.Source:
                                                returnValue = asset.Source;
                                                break;
                                            default:
                                                break;
                                        }
                                    }
                                }
                                else
                                {
                                    var asset = childElement.GetAsset(propertyName);

                                    if (asset == null)
                                    {
                                        continue;
                                    }

                                    // The same choice applies to assets read directly from the
                                    // element.
                                    switch (paragraphData.AssetPropertyType)
                                    {
                                        case AssetPropertyTypes.Path:
                                            returnValue = asset.Filename;
                                            break;
                                        case AssetPropertyTypes.Description:
                                            returnValue = asset.Description;
                                            break;
                                        case AssetPropertyTypes.Source:
                                            returnValue = asset.Source;
                                            break;
                                        default:
                                            break;
                                    }
                                }

                                if (i == 0)
                                {
                                    returnValueWildcard += returnValue;
                                }
                                else
                                {
                                    returnValueWildcard += "<br>" + returnValue;
                                }
                            }
                            return returnValueWildcard;
                        case DataTypes.Location:
                            // In the Location join, the two element kinds read differently. A
                            // CanvasAction element uses a default with empty points, and any
                            // LocationPropertyType other than End gives the start point. Other
                            // elements use the single-argument lookup, so a null location or an
                            // unmatched type leaves the value empty.
                            for (int i = 0; i < childElements.Count; i++)
                            {
                                ChildElement childElement = childElements[i];
                                string returnValue = string.Empty;

                                if (propertyType == PropertyTypes.CanvasAction)
                                {
                                    var ppc = childElement.GetPPC(actionType);

                                    if (ppc != null)
                                    {
                                        // The three empty strings make a missing location produce
                                        // empty points, which the IsNullOrEmpty check below then
                                        // drops.
                                        var location = ppc.GetLocation(propertyName, new LocationData("", "", ""));

                                        switch (paragraphData.LocationPropertyType)
                                        {
                                            case LocationPropertyTypes.End:
                                                returnValue = location.EndPoint;
                                                break;
                                            case LocationPropertyTypes.Start:
                                            default:
                                                returnValue = location.StartPoint;
                                                break;
                                        }
                                    }
                                }
                                else
                                {
                                    var location = childElement.GetLocation(propertyName);

                                    if (location != null)
                                    {
                                        returnValue = string.Empty;

                                        switch (paragraphData.LocationPropertyType)
                                        {
                                            case LocationPropertyTypes.Start:
                                                returnValue = location.StartPoint;
                                                break;
                                            case LocationPropertyTypes.End:
                                                returnValue = location.EndPoint;
                                                break;
                                            default:
                                                break;
                                        }
                                    }
                                }

                                // Empty points are left out entirely, with no separator. Non-empty
                                // ones are formatted by GetLocationText according to
                                // LocationDisplayType before joining.
                                if (!string.IsNullOrEmpty(returnValue))
                                {
                                    var locationText = GetLocationText(returnValue, paragraphData.LocationDisplayType);

                                    if (i == 0)
                                    {
                                        returnValueWildcard += locationText;
                                    }
                                    else
                                    {
                                        returnValueWildcard += "<br>" + locationText;
                                    }
                                }
                            }
                            return returnValueWildcard;
                        case DataTypes.Number:
                            // In the Number join, every element contributes. A missing property,
                            // or a CanvasAction element without a GetPPC result, shows as "0",
                            // because 0 is both the starting text and the GetNumber fallback.
                            for (int i = 0; i < childElements.Count; i++)
                            {
                                ChildElement childElement = childElements[i];
                                string returnValue = "0";

                                if (propertyType == PropertyTypes.CanvasAction)
                                {
                                    var ppc = childElement.GetPPC(actionType);

                                    if (ppc != null)
                                    {
                                        returnValue = ppc.GetNumber(propertyName, 0).ToString();
                                    }
                                }
                                else
                                {
                                    returnValue = childElement.GetNumber(propertyName, 0).ToString();
                                }

                                if (i == 0)
                                {
                                    returnValueWildcard += returnValue.ToString();
                                }
                                else
                                {
                                    returnValueWildcard += "<br>" + returnValue.ToString();
                                }
                            }
                            return returnValueWildcard;
                        case DataTypes.Boolean:
                            // In the Boolean join, values are formatted with bool.ToString, which
                            // gives "True" or "False". Missing values read as False, so three
                            // elements could give "True<br>False<br>False".
                            for (int i = 0; i < childElements.Count; i++)
                            {
                                ChildElement childElement = childElements[i];
                                bool returnValue = false;

                                if (propertyType == PropertyTypes.CanvasAction)
                                {
                                    var ppc = childElement.GetPPC(actionType);

                                    if (ppc != null)
                                    {
                                        returnValue = ppc.GetBoolean(propertyName, false);
                                    }
                                }
                                else
                                {
                                    returnValue = childElement.GetBoolean(propertyName, false);
                                }

                                if (i == 0)
                                {
                                    returnValueWildcard += returnValue.ToString();
                                }
                                else
                                {
                                    returnValueWildcard += "<br>" + returnValue.ToString();
                                }
                            }
                            return returnValueWildcard;
                        case DataTypes.Package:
                            // In the Package join, an element with no package adds nothing. For
                            // CanvasAction, a missing GetPPC result also yields a null package
                            // through the null-conditional call.
                            for (int i = 0; i < childElements.Count; i++)
                            {
                                ChildElement childElement = childElements[i];
                                string returnValue = string.Empty;

                                PackageData package;

                                if (propertyType == PropertyTypes.CanvasAction)
                                {
                                    var ppc = childElement.GetPPC(actionType);

                                    package = ppc?.GetPackage(propertyName, null);
                                }
                                else
                                {
                                    package = childElement.GetPackage(propertyName, null);
                                }

                                if (package != null)
                                {
                                    // The default form joins the folder and the asset filename
                                    // with "/", so folder "media" and file "a.png" give
                                    // "media/a.png".
                                    switch (paragraphData.PackagePropertyType)
                                    {
                                        case PackagePropertyTypes.Folder:
                                            returnValue = package.FolderName;
                                            break;
                                        case PackagePropertyTypes.AssetDescription:
                                            returnValue = package.Asset.Description;
                                            break;
                                        case PackagePropertyTypes.AssetSource:
                                            returnValue = package.Asset.Source;
                                            break;
                                        default:
                                            returnValue = package.FolderName + "/" + package.Asset.Filename;
                                            break;
                                    }

                                    if (i == 0)
                                    {
                                        returnValueWildcard += returnValue;
                                    }
                                    else
                                    {
                                        returnValueWildcard += "<br>" + returnValue;
                                    }
                                }
                            }
                            return returnValueWildcard;
                        default:
                            break;
                    }
                }

                // The single-element path requires the index text to parse as an integer. A "*"
                // that reaches this point, because its data type had no case above, fails the
                // parse and ends in "".
                if (int.TryParse(propertyIndex.ToString(), out int index))
                {
                    // Zero or negative indexes return "" instead of reading out of range.
                    if (index < 1)
                    {
                        return string.Empty;
                    }

                    // An index past the end also returns "". For example, index 4 with three
                    // matches gives "", and index 2 reads childElements[1].
                    if (childElements.Count < index)
                    {
                        return string.Empty;
                    }

                    var childElement = childElements[index - 1];

                    switch (dataType)
                    {
                        case DataTypes.Text:
                            // For a single Text element, a CanvasAction element without a GetPPC
                            // result returns "", and a missing property reads as "".
                            string returnValue = string.Empty;

                            if (propertyType == PropertyTypes.CanvasAction)
                            {
                                var ppc = childElement.GetPPC(actionType);

                                if (ppc != null)
                                {
                                    returnValue = ppc.GetString(propertyName, string.Empty);
                                }
                            }
                            else
                            {
                                returnValue = childElement.GetString(propertyName, string.Empty);
                            }

                            // Only the Text type strips rich text; the other data types return the
                            // raw stored values.
                            if (removeRichText)
                            {
                                return HtmlUtilities.ConvertToPlainText(returnValue);
                            }
                            else
                            {
                                return returnValue;
                            }
                        case DataTypes.Asset:
                            // For a single Asset, a missing asset is read from a default built
                            // from empty strings instead of throwing. Path and any unlisted
                            // AssetPropertyType return the filename. A CanvasAction element
                            // without a GetPPC result returns "".
                            if (propertyType == PropertyTypes.CanvasAction)
                            {
                                var ppc = childElement.GetPPC(actionType);

                                if (ppc != null)
                                {
                                    var asset = ppc.GetAsset(propertyName, new AssetData("", "", "", null));

                                    switch (paragraphData.AssetPropertyType)
                                    {
                                        case AssetPropertyTypes.Description:
                                            return asset.Description;
                                        case AssetPropertyTypes.Source:
                                            return asset.Source;
                                        case AssetPropertyTypes.Path:
                                        default:
                                            return asset.Filename;
                                    }
                                }
                                else
                                {
                                    return string.Empty;
                                }
                            }
                            else
                            {
                                var asset = childElement.GetAsset(propertyName, new AssetData("", "", "", null));

                                switch (paragraphData.AssetPropertyType)
                                {
                                    case AssetPropertyTypes.Description:
                                        return asset.Description;
                                    case AssetPropertyTypes.Source:
                                        return asset.Source;
                                    case AssetPropertyTypes.Path:
                                    default:
                                        return asset.Filename;
                                }
                            }
                        case DataTypes.Location:
                            // For a single Location, unlike the "*" path for non-action elements,
                            // both element kinds use an all-empty default. Any
                            // LocationPropertyType other than End falls back to the start point.
                            string returnLocationValue = string.Empty;

                            if (propertyType == PropertyTypes.CanvasAction)
                            {
                                var ppc = childElement.GetPPC(actionType);

                                if (ppc != null)
                                {
                                    var location = ppc.GetLocation(propertyName, new LocationData("", "", ""));

                                    switch (paragraphData.LocationPropertyType)
                                    {
                                        case LocationPropertyTypes.End:
                                            returnLocationValue = location.EndPoint;
                                            break;
                                        case LocationPropertyTypes.Start:
                                        default:
                                            returnLocationValue = location.StartPoint;
                                            break;
                                    }
                                }
                            }
                            else
                            {
                                var location = childElement.GetLocation(propertyName, new LocationData("", "", ""));

                                switch (paragraphData.LocationPropertyType)
                                {
                                    case LocationPropertyTypes.End:
                                        returnLocationValue = location.EndPoint;
                                        break;
                                    case LocationPropertyTypes.Start:
                                    default:
                                        returnLocationValue = location.StartPoint;
                                        break;
                                }
                            }

                            // An empty point returns "" without calling GetLocationText.
                            if (string.IsNullOrEmpty(returnLocationValue))
                            {
                                return string.Empty;
                            }

                            return GetLocationText(returnLocationValue, paragraphData.LocationDisplayType);
                        case DataTypes.Number:
                            // For a single Number, a CanvasAction element without a GetPPC result
                            // returns "-1". That is distinct from a missing property, which reads
                            // as the fallback 0.
                            if (propertyType == PropertyTypes.CanvasAction)
                            {
                                var ppc = childElement.GetPPC(actionType);

                                if (ppc != null)
                                {
                                    return ppc.GetNumber(propertyName, 0).ToString();
                                }
                                else
                                {
                                    return "-1";
                                }
                            }
                            else
                            {
                                return childElement.GetNumber(propertyName, 0).ToString();
                            }
                        case DataTypes.Boolean:
                            // For a single Boolean, a CanvasAction element without a GetPPC result
                            // returns "unknown". Otherwise the result is "True" or "False", with
                            // missing values read as False.
                            if (propertyType == PropertyTypes.CanvasAction)
                            {
                                var ppc = childElement.GetPPC(actionType);

                                if (ppc != null)
                                {
                                    return ppc.GetBoolean(propertyName, false).ToString();
                                }
                                else
                                {
                                    return "unknown";
                                }
                            }
                            else
                            {
                                return childElement.GetBoolean(propertyName, false).ToString();
                            }
                        case DataTypes.Package:
                            // For a single Package, a missing package is read from a default with
                            // an empty folder name. The default form is the folder and the asset
                            // filename joined by "/". A CanvasAction element without a GetPPC
                            // result returns "".
                            if (propertyType == PropertyTypes.CanvasAction)
                            {
                                var ppc = childElement.GetPPC(actionType);

                                if (ppc != null)
                                {
                                    var package = ppc.GetPackage(propertyName, new PackageData("", null));

                                    switch (paragraphData.PackagePropertyType)
                                    {
                                        case PackagePropertyTypes.Folder:
                                            return package.FolderName;
                                        case PackagePropertyTypes.AssetDescription:
                                            return package.Asset.Description;
                                        case PackagePropertyTypes.AssetSource:
                                            return package.Asset.Source;
                                        default:
                                            return package.FolderName + "/" + package.Asset.Filename;
                                    }
                                }
                                else
                                {
                                    return "";
                                }
                            }
                            else
                            {
                                var package = childElement.GetPackage(propertyName, new PackageData("", null));

                                switch (paragraphData.PackagePropertyType)
                                {
                                    case PackagePropertyTypes.Folder:
                                        return package.FolderName;
                                    case PackagePropertyTypes.AssetDescription:
                                        return package.Asset.Description;
                                    case PackagePropertyTypes.AssetSource:
                                        return package.Asset.Source;
                                    default:
                                        return package.FolderName + "/" + package.Asset.Filename;
                                }
                            }
                        // A data type without a case breaks out to the final empty return.
                        default:
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are only written to the console; the caller gets the same "" as for a
                // query with no match.
                Console.WriteLine(ex.Message);
                return string.Empty;
            }

            // Reached for an index that is not an integer, or for a data type that no switch case
            // handles.
            return string.Empty;
        }

        // Helper to get asset data from the query
        private static string GetAssetFromQuery(GraphicData graphicData, Storyboard storyboard = null)
        {
            // GetAssetFromQuery runs the same selection and where pipeline for graphics, but
            // always returns the filename of one element's asset. It has no "*" form and ignores
            // any asset property type. Exceptions are handled as in the text helper: the message
            // is printed and "" is returned.
            try
            {
                // Use provided storyboard or fall back to connection information
                var workingStoryboard = storyboard ?? ConnectionInformation.Storyboard;
                // Without any storyboard there is nothing to query, so the method returns before
                // reading any query field.
                if (workingStoryboard == null)
                    return "";
                var propertyType = graphicData.PropertyType;
                var propertyQuery = graphicData.PropertyQuery;
                // The index defaults to 1. A "*" or any other non-integer text fails the TryParse
                // below and returns "".
                var propertyIndex = propertyQuery.PropertyIndex ?? 1;
                var cecName = propertyQuery.ChildElementCollectionName;
                var childElementName = propertyQuery.ChildElementName;
                string propertyName = propertyQuery.PropertyName;
                var whereProperty = propertyQuery.WhereProperty;
                var whereValue = propertyQuery.WhereValue;
                var elementType = propertyQuery.ElementType;
                var canvasElementName = propertyQuery.CanvasElementName;
                var startsWith = propertyQuery.StartsWith;
                var actionType = propertyQuery.ActionType;
                // Default variables for filtering out the childElements
                // Setting the CC to a default value of a new ChildElementCollection, so that when the returned element is found, it is empty
                ChildElementCollection elementCollection = new ChildElementCollection("children");
                List<ChildElement> childElements;
                // The collection is chosen as in the text helper, plus a CanvasGraphic branch. The
                // block after this one also runs for CanvasGraphic, and its values, "Graphic" and
                // the actionType where pair, are the ones that remain in effect.
                if (propertyType == PropertyTypes.CommonChildren)
                {
                    elementCollection = workingStoryboard.Properties.GetCEC(cecName, null);
                }
                else if (propertyType == PropertyTypes.Specific || propertyType == PropertyTypes.CanvasAction)
                {
                    // As in the text helper, this element type is not used to narrow CanvasAction
                    // queries; only Specific queries narrow by type.
                    elementType = propertyType == PropertyTypes.CanvasAction ? "canvasElement" : elementType;
                    elementCollection = workingStoryboard.Children;
                }
                else if (propertyType == PropertyTypes.CanvasGraphic)
                {
                    elementType = "canvasElement";
                    propertyName = "graphic";

                    elementCollection = workingStoryboard.Children;
                }

                // CanvasGraphic mirrors CanvasText. It reads the "Graphic" property and filters on
                // actionType equal to the query's ActionType. Candidates are elements whose
                // displayType is "graphic", matched by name prefix, by exact name, or, with no
                // name, by an ElementType of canvaselement.
                if (propertyType == PropertyTypes.CanvasGraphic)
                {
                    elementCollection = workingStoryboard.Children;
                    propertyName = "Graphic";

                    whereProperty = "actionType";
                    whereValue = propertyQuery.ActionType;
                    elementType = "canvasElement";

                    if (!string.IsNullOrWhiteSpace(canvasElementName))
                    {
                        if (propertyQuery.StartsWith)
                        {
                            // Prefix and exact name matches both ignore case, and neither checks
                            // the element type.
                            childElements =
                                elementCollection.FindAll(x => x.Name.ToLower().StartsWith(canvasElementName.ToLower()) &&
                                                            x.GetString("displayType", "").ToLower() == "graphic");
                        }
                        else
                        {
                            childElements = elementCollection.FindAll(x => x.Name.ToLower() == canvasElementName.ToLower() &&
                                                            x.GetString("displayType", "").ToLower() == "graphic");
                        }
                    }
                    else
                    {
                        childElements =
                            elementCollection.FindAll(
                                x => x.ElementType.ToLower() == "canvaselement" &&
                                            x.GetString("displayType", "").ToLower() == "graphic");
                    }
                }
                else if (propertyType == PropertyTypes.CanvasAction)
                {
                    // CanvasAction candidates match the query's action type ignoring case. A null
                    // action type throws here and ends in "".
                    childElements =
                        elementCollection.FindAll(
                            x => x.GetString("ActionType", string.Empty).ToLower() == actionType.ToLower());

                }
                else
                {
                    // With no child element name, the whole collection is kept; otherwise only the
                    // elements whose name matches, ignoring case.
                    childElements = childElementName == null
                        ? elementCollection.ToList()
                        : elementCollection.FindAll(x => x.Name.ToLower() == childElementName?.ToLower());
                }

                // Specific queries narrow by element type only when one is given.
                if (propertyType == PropertyTypes.Specific && !string.IsNullOrEmpty(elementType))
                {
                    childElements =
                        childElements.FindAll(
                            x => x.ElementType.ToLower() == elementType.ToLower());
                }

                // The where filter uses the same rules as in GetTextFromQuery: strings ignore
                // case, numbers compare as text, boolean text must parse, and exceptions remove
                // the element. Walking from the end keeps removal from skipping elements.
                if (!string.IsNullOrWhiteSpace(whereProperty))
                {
                    if (propertyType == PropertyTypes.CanvasAction)
                    {
                        for (int i = childElements.Count - 1; i >= 0; i--)
                        {
                            var childElementTemp = childElements[i];
                            try
                            {
                                // For CanvasAction, values come from the element's GetPPC result.
                                // An element without one is kept.
                                var ppc = childElementTemp.GetPPC(actionType);

                                if (ppc != null)
                                {
                                    var whereValueProperty = ppc.GetValue(whereProperty, new object());

                                    if (whereValueProperty is string)
                                    {
                                        if ((whereValueProperty as string).ToLower() != whereValue?.ToLower())
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else if (whereValueProperty is int)
                                    {
                                        if (((int)whereValueProperty).ToString() != whereValue)
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else if (whereValueProperty is double)
                                    {
                                        if (((double)whereValueProperty).ToString() != whereValue)
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else if (whereValueProperty is bool)
                                    {
                                        bool whereValueRemove = (bool)whereValueProperty;

                                        if (whereValueRemove != bool.Parse(whereValue))
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else
                                    {
                                        // A placeholder or other non-null value is removed only
                                        // when the where value parses as true.
                                        if (whereValueProperty != null && bool.TryParse(whereValue, out bool value))
                                        {
                                            if (value)
                                            {
                                                childElements.Remove(childElementTemp);
                                            }
                                        }
                                    }
                                }
                            }
                            catch
                            {
                                childElements.Remove(childElementTemp);
                            }
                        }
                    }
                    else if (propertyType != PropertyTypes.CanvasText || (!string.IsNullOrEmpty(whereValue)))
                    {
                        // For CanvasGraphic the where value is the query's ActionType, so an empty
                        // action type skips filtering and keeps every graphic element.
                        if (propertyType != PropertyTypes.CanvasGraphic || (!string.IsNullOrEmpty(whereValue)))
                        {
                            for (int i = childElements.Count - 1; i >= 0; i--)
                            {
                                var childElementTemp = childElements[i];
                                try
                                {
                                    // Non-action types read the compared value from the element
                                    // itself, with a fresh object as the fallback.
                                    var whereValueProperty = childElementTemp.GetValue(whereProperty, new object());

                                    if (whereValueProperty is string)
                                    {
                                        if ((whereValueProperty as string).ToLower() != whereValue?.ToLower())
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else if (whereValueProperty is int)
                                    {
                                        if (((int)whereValueProperty).ToString() != whereValue)
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else if (whereValueProperty is double)
                                    {
                                        if (((double)whereValueProperty).ToString() != whereValue)
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else if (whereValueProperty is bool)
                                    {
                                        bool whereValueRemove = (bool)whereValueProperty;

                                        if (whereValueRemove != bool.Parse(whereValue))
                                        {
                                            childElements.Remove(childElementTemp);
                                        }
                                    }
                                    else
                                    {
                                        if (whereValueProperty != null && bool.TryParse(whereValue, out bool value))
                                        {
                                            if (value)
                                            {
                                                childElements.Remove(childElementTemp);
                                            }
                                        }
                                    }
                                }
                                catch
                                {
                                    // An element whose value cannot be read or compared is
                                    // dropped, and the remaining elements are still filtered.
                                    childElements.Remove(childElementTemp);
                                }
                            }
                        }
                    }
                }

                if (int.TryParse(propertyIndex.ToString(), out int index))
                {
                    // Indexes are 1-based. Zero, a negative number or a value past the end returns
                    // "".
                    if (index < 1)
                    {
                        return string.Empty;
                    }

                    if (childElements.Count < index)
                    {
                        return string.Empty;
                    }

                    var childElement = childElements[index - 1];

                    AssetData asset;

                    // For CanvasAction the asset comes from the GetPPC result, and an element
                    // without one gets an empty default. In every branch a missing asset falls
                    // back to the same default built from empty strings, so no null reaches the
                    // return below.
                    if (propertyType == PropertyTypes.CanvasAction)
                    {
                        var ppc = childElement.GetPPC(actionType);

                        if (ppc != null)
                        {
                            asset = ppc.GetAsset(propertyName, new AssetData("", "", "", null));
                        }
                        else
                        {
                            asset = new AssetData("", "", "", null);
                        }
                    }
                    else
                    {
                        asset = childElement.GetAsset(propertyName, new AssetData("", "", "", null));
                    }

                    // Only the filename is returned; a graphic query cannot reach descriptions or
                    // sources.
                    return asset.Filename;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                return string.Empty;
            }

            return string.Empty;
        }

        // Helper method to create paragraph properties with spacing from ParagraphElement
        private static ParagraphProperties CreateParagraphProperties(ParagraphElement paragraphElement)
        {
            // A new ParagraphProperties is created on each call and returned in every case. With a
            // null element, or with custom spacing turned off, it stays empty, so the paragraph
            // keeps the spacing its style or the document defaults give.
            var pPr = new ParagraphProperties();

            if (paragraphElement == null)
            {
                return pPr;
            }

            // Only add spacing if UseCustomSpacing is enabled
            if (!paragraphElement.UseCustomSpacing)
            {
                return pPr;
            }

            // Negative point values are clamped to zero before the conversion, so a SpaceBefore of
            // 6 gives Before "120" and a value of -4 gives "0".
            int spaceBefore = Math.Max(0, paragraphElement.SpaceBefore) * 20; // Convert points to twips
            int spaceAfter = Math.Max(0, paragraphElement.SpaceAfter) * 20;   // Convert points to twips

            // Create spacing element even if values match the current defaults so user customizations persist
            // Using SpacingBetweenLines element for proper paragraph spacing
            var spacingBetweenLines = new SpacingBetweenLines
            {
                Before = spaceBefore.ToString(),
                After = spaceAfter.ToString(),
                Line = "240", // 240 twips = 12pt (standard single line spacing)
                LineRule = LineSpacingRuleValues.Auto
            };

            // The spacing element is the only child added. With LineRule Auto, Line is measured in
            // 240ths of a line, so "240" means single spacing, while Before and After stay in
            // twips.
            pPr.Append(spacingBetweenLines);
            return pPr;
        }

        // Helper method to apply paragraph spacing to RTF content
        private static string ApplyParagraphSpacingToRtf(string rtfText, ParagraphElement paragraphElement)
        {
            // Null or whitespace text and a null element return the input unchanged. Unlike
            // CreateParagraphProperties, this helper does not check UseCustomSpacing, so spacing
            // is written whenever an element is given.
            if (string.IsNullOrWhiteSpace(rtfText) || paragraphElement == null)
            {
                return rtfText;
            }

            // Convert points to twips for RTF (1 point = 20 twips)
            int spaceBefore = Math.Max(0, paragraphElement.SpaceBefore) * 20;
            // The spacing is built as \sb and \sa with twip values, so 6 and 12 points give
            // "\sb120\sa240". Every existing \sb or \sa followed by digits is removed first,
            // anywhere in the text, so that the newly inserted pair is not stripped in turn. The
            // pair is then placed after each \pard.
            int spaceAfter = Math.Max(0, paragraphElement.SpaceAfter) * 20;

            // RTF spacing control words: \sb (space before) and \sa (space after)
            string spacingCommands = string.Format("\\sb{0}\\sa{1}", spaceBefore, spaceAfter);

            // Remove any existing spacing commands first
            rtfText = System.Text.RegularExpressions.Regex.Replace(rtfText, @"\\s[ba]\d+", "");

            // Insert spacing commands after \pard (paragraph reset command)
            rtfText = System.Text.RegularExpressions.Regex.Replace(rtfText, @"\\pard", $"\\pard{spacingCommands}");

            // When the text has no \pard, the old spacing words are still removed but no new ones
            // are inserted.
            return rtfText;
        }
    }
}
