using System;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Kinds of canvas element, one bit each, so the set of kinds a canvas action applies to is one
    /// number (CanvasActionsEditorDialog keeps it in the action's properties).
    /// </summary>
    [Flags]
    public enum CanvasElementTypes
    {
        None = 0,
        Rectangle = 1 << 0,
        Ellipse = 1 << 1,
        Polygon = 1 << 2,
        Line = 1 << 3,
        Text = 1 << 4,
        Graphic = 1 << 5,
        Video = 1 << 6,
        Html = 1 << 7
    }
}
