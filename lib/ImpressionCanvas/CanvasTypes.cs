using System;
using System.Drawing;
using Impression.Persistence;

namespace ImpressionCanvas
{
    /// <summary>An element drawn on the canvas; Refresh draws it again from its data.</summary>
    public interface ICanvasElement
    {
        void Refresh();
    }

    /// <summary>Something that holds canvas elements.</summary>
    public interface ICanvasContainer
    {
    }

    /// <summary>One element's dimensions before and after a change (for undoing moves of several elements).</summary>
    public class CanvasElementChange
    {
        public CanvasElementChange(string elementId, Rectangle originalDimensions, Rectangle changedDimensions)
        {
            ElementId = elementId;
            OriginalDimensions = originalDimensions;
            ChangedDimensions = changedDimensions;
        }

        public string ElementId { get; }
        public Rectangle OriginalDimensions { get; }
        public Rectangle ChangedDimensions { get; }
    }

    /// <summary>What a canvas uses where the project sets nothing.</summary>
    public static class CanvasDefaults
    {
        public const int BackgroundWidth = 1024;
        public const int BackgroundHeight = 768;
        public const int ShapeStroke = 2;
        public const int LineStroke = 2;
        public static readonly Color BackgroundColor = Color.White;
        public static readonly Color ShapeStrokeColor = Color.Black;
        public static readonly Color ShapeFillColor = Color.Transparent;
        public static readonly Color LineColor = Color.Black;
        public static readonly Color ActiveColor = Color.FromArgb(255, 0x3C, 0xA6, 0xC4);

        /// <summary>A new font each time, so a caller's change does not alter the default.</summary>
        public static FontData FontStyle => new FontData("Arial", 16);
    }

    public static class ColorExtensions
    {
        /// <summary>"#RRGGBB" for an opaque colour, "#AARRGGBB" otherwise.</summary>
        public static string ToHexaString(this Color color)
        {
            return new ColorData(color).HTMLString;
        }
    }
}
