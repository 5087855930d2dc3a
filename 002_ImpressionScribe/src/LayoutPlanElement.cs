using System.Collections.Generic;

/// <summary>
/// A simple class that represents a AI Generated Library Item.
/// </summary>
public class LayoutPlanElement
{
    /// <summary>
    /// Names the control element kind, as seen in the example values.
    /// </summary>
    public string ElementType { get; set; }                      // e.g., "TextField", "Checkbox", "Number", "Color", "Graphic", "List", "Selector", "MediaPackage"
    public string PropertyName { get; set; }                     // Actual name of the property (e.g., "OptionalText", "Enabled")
    /// <summary>
    /// Holds the name and value pairs from this element's meta children.
    /// </summary>
    public List<MetaInfo> Meta { get; set; } = new List<MetaInfo>(); // Any <meta> children of this element
    /// <summary>
    /// Nested elements form a tree under this one.
    /// </summary>
    public List<LayoutPlanElement> Children { get; set; } = new List<LayoutPlanElement>(); // Recursive children (e.g., List, Selector, Sequencer need children)
    public string Description { get; set; }
    public bool IsRequired { get; set; }

	public LayoutPlanElement()
    {
    }
}

/// <summary>
/// A simple class that represents a name:value pair.
/// </summary>
public class MetaInfo
{
    /// <summary>
    /// Holds the name attribute of a meta element.
    /// </summary>
    public string Name { get; set; }
    public string Value { get; set; }

    public MetaInfo()
    {
    }
}
