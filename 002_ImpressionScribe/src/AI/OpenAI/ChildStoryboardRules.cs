using System;
using System.Linq;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Shared rules for child storyboards - the storyboards one creates or displays inside
    /// another. These must match the runtime, otherwise a planned lesson can do or refuse the
    /// wrong thing and fail late, when it is built.
    /// </summary>
    public static class ChildStoryboardRules
    {
        public const string BuiltInContainerSbType = "container";

        /// <summary>
        /// The built-in sequential container. Its children form one path: the first plays, and
        /// when that child ends its next child plays, and so on, without the learner navigating.
        /// </summary>
        public static bool IsBuiltInContainer(string? sbType)
        {
            // A missing type compares as an empty string, so null is never the container.
            return string.Equals((sbType ?? string.Empty).Trim(), BuiltInContainerSbType, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Whether the layout routes the user between its children: the layout id or its
        /// category is "menu".
        /// </summary>
        public static bool IsMenu(LayoutSummary? layout)
        {
            return layout != null
                && (string.Equals((layout.sbType ?? string.Empty).Trim(), "menu", StringComparison.OrdinalIgnoreCase)
                    || string.Equals((layout.category ?? string.Empty).Trim(), "menu", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// What an instance of the given layout may have as child storyboards.
        /// <para>
        /// A requirement declared on the layout ('required', 'optional' or 'none') wins;
        /// otherwise the built-in container requires children and a menu allows them.
        /// </para>
        /// </summary>
        public static ChildRequirement GetRequirement(string? sbType, LayoutSummary? layout, string? storyboardCategory = null)
        {
            // The built-in container type decides first, ahead of anything its layout declares.
            if (IsBuiltInContainer(sbType)) return ChildRequirement.Required;
            // Only the exact lowercase words match here; any other value falls through to the
            // inferred rules below.
            switch (layout?.childStoryboards)
            {
                case "required": return ChildRequirement.Required;
                case "optional": return ChildRequirement.Optional;
                case "none":     return ChildRequirement.None;
            }
            // A layout that is itself the built-in container requires children.
            if (layout != null && (IsBuiltInContainer(layout.sbType) || string.Equals((layout.category ?? string.Empty).Trim(), BuiltInContainerSbType, StringComparison.OrdinalIgnoreCase)))
                return ChildRequirement.Required;
            // The storyboard's own category can make it a menu even when its layout is not one.
            if (IsMenu(layout) || string.Equals(storyboardCategory, "menu", StringComparison.OrdinalIgnoreCase))
                return ChildRequirement.Optional;
            return ChildRequirement.None;
        }

        /// <summary>
        /// Whether a child with this type is one the parent's layout allows. A parent without a
        /// declared set allows anything.
        /// </summary>
        public static bool AllowsChild(LayoutSummary? parent, string? childType, string? childCategory)
        {
            // The child's type or its category may match an allowed entry. Entries are compared
            // without case but are not trimmed, so an entry with spaces never matches.
            if (parent?.childTypes == null || parent.childTypes.Count == 0) return true;
            return parent.childTypes.Any(allowed =>
                string.Equals(allowed, (childType ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase)
                || string.Equals(allowed, (childCategory ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The prefix followed by the allowed child types - or an empty string where the layout declares no restriction.</summary>
        public static string DescribeAllowedChildren(LayoutSummary? layout, string prefix)
        {
            if (layout?.childTypes == null || layout.childTypes.Count == 0) return string.Empty;
            return prefix + string.Join(", ", layout.childTypes);
        }

        /// <summary>
        /// The child rule for an instance of the given layout, phrased for the catalog table.
        /// </summary>
        /// <param name="sbType">The diagram type being placed (the built-in container is named by type, not layout).</param>
        /// <param name="layout">The layout being instantiated, or null when it is not in the catalog.</param>
        public static string Describe(string? sbType, LayoutSummary? layout)
        {
            if (IsBuiltInContainer(sbType)) return "required - any storyboard types that form one path";
            // No storyboard category is passed here, so a storyboard that is a menu only by its
            // own category is described as "none".
            var requirement = GetRequirement(sbType, layout);

            // Declared child types are only listed, not enforced; a menu with a declared list is
            // described by that list.
            if (requirement == ChildRequirement.Optional)
            {
                // Where the layout declares its child types, they are listed.
                return layout?.childTypes?.Count > 0
                    ? "optional - children must be: " + string.Join(", ", layout.childTypes)
                    : IsMenu(layout)
                        ? "optional - the storyboards its choices lead to"
                        : "optional - any storyboard types";
            }

            if (requirement == ChildRequirement.Required)
                return "required - " + (layout?.childTypes?.Count > 0
                    ? "children must be: " + string.Join(", ", layout.childTypes)
                    : "any storyboard types");

            return "none - a leaf; never give it child storyboards";
        }
    }
}
