#nullable disable

using System;
using System.Collections.Generic;
using System.Xml;
using Newtonsoft.Json;

/// <summary>
/// Parses layout form XML and converts it to a JSON-serializable object tree
/// that can be consumed by an LLM prompt.
/// </summary>
public static class LayoutParser
{
    /// <summary>
    /// Matched case-insensitively against element names.
    /// </summary>
    private static readonly HashSet<string> IgnoredElementTypes = new(StringComparer.OrdinalIgnoreCase)
    {
        "Spacer",
        "Instructions"
    };

    private static readonly HashSet<string> ContainerOnlyElements = new(StringComparer.OrdinalIgnoreCase)
    {
        "Group",
        "Row"
    };

    /// <summary>
    /// Parses the given XML content into a layout object tree.
    /// </summary>
    /// <param name="xmlContent">The XML content to parse.</param>
    /// <returns>The root layout element.</returns>
    public static LayoutPlanElement ParseLayout(string xmlContent)
    {
        var doc = new XmlDocument();
        doc.LoadXml(xmlContent);

        var root = doc.DocumentElement;
        // The root name check is case-sensitive, unlike the ignored and container sets.
        if (root == null || root.Name != "Layout")
        {
            throw new InvalidOperationException("Root element must be <Layout>");
        }

        var layoutPlan = new LayoutPlanElement
        {
            ElementType = "Layout"
        };

        foreach (XmlNode node in root.ChildNodes)
        {
            // Text, comment and whitespace nodes under the root are skipped.
            if (node.NodeType == XmlNodeType.Element)
            {
                var childElement = ParseElement((XmlElement)node);
                if (childElement != null && ContainerOnlyElements.Contains(node.Name) && childElement.Children.Count > 0)
                {
                    layoutPlan.Children.AddRange(childElement.Children);
                }
                else if (childElement != null)
                {
                    layoutPlan.Children.Add(childElement);
                }
            }
        }

        return layoutPlan;
    }

    /// <summary>
    /// Parses the given XML content into a layout object tree and serializes it to JSON.
    /// </summary>
    /// <param name="xmlContent">The XML content to parse.</param>
    /// <returns>JSON representation of the layout object tree.</returns>
    public static string ParseLayoutToJson(string xmlContent)
    {
        var layoutPlan = ParseLayout(xmlContent);
        return SerializeLayoutPlan(layoutPlan);
    }

    /// <summary>
    /// Serializes the given layout to a JSON string.
    /// </summary>
    public static string SerializeLayoutPlan(LayoutPlanElement layout)
    {
        return JsonConvert.SerializeObject(layout, Newtonsoft.Json.Formatting.Indented);
    }

    private static LayoutPlanElement? ParseElement(XmlElement element)
    {
        // Ignored types are discarded before their children are read, so nothing nested inside
        // them appears in the result.
        if (IgnoredElementTypes.Contains(element.Name))
        {
            return null;
        }

        var planElement = new LayoutPlanElement
        {
            ElementType = element.Name,
            PropertyName = element.GetAttribute("propertyName")
        };

        bool hasMeta = false;
        foreach (XmlNode child in element.ChildNodes)
        {
            if (child is XmlElement childElement)
            {
                if (childElement.Name == "meta")
                {
                    hasMeta = true;
                    string metaName = childElement.GetAttribute("name");
                    // Trimming lets a padded value such as " TRUE " still count as required below.
                    string metaValue = childElement.InnerText.Trim();

                    planElement.Meta.Add(new MetaInfo
                    {
                        Name = metaName,
                        Value = metaValue
                    });

                    // Ensure the required flag is propagated from the meta name
                    if (metaName == "required" && metaValue.Equals("true", StringComparison.OrdinalIgnoreCase))
                    {
                        // The flag is only ever set, never cleared, so any one matching required
                        // meta marks the element.
                        planElement.IsRequired = true;
                    }
                }
                else if (childElement.Name == "description")
                {
                    planElement.Description = childElement.InnerText.Trim();
                }
            }
        }

        // Skip elements that have neither meta nor a description
        if (!hasMeta && !ContainerOnlyElements.Contains(element.Name))
        {
            // A non-container element with neither meta nor a non-blank description is dropped
            // together with its whole subtree.
            if (string.IsNullOrWhiteSpace(planElement.Description))
            {
                return null;
            }
        }

        // This second pass runs only after the keep check, so children of dropped elements are
        // never parsed.
        foreach (XmlNode child in element.ChildNodes)
        {
            if (child is XmlElement childElement && childElement.Name != "meta" && childElement.Name != "description")
            {
                var childPlanElement = ParseElement(childElement);
                if (childPlanElement != null)
                {
                    // A Group or Row with kept children is replaced by all of them.
                    if (ContainerOnlyElements.Contains(childElement.Name) && childPlanElement.Children.Count > 0)
                    {
                        planElement.Children.AddRange(childPlanElement.Children);
                    }
                    else
                    {

                        planElement.Children.Add(childPlanElement);
                    }
                }
            }
        }

        if (!hasMeta && string.IsNullOrWhiteSpace(planElement.Description) && planElement.Children.Count == 0)
        {
            return null;
        }

        return planElement;
    }
}
