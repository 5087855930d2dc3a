// Stands in for RichTextBoxToolBar.RichTextOptions (the outside RichTextBoxToolBar library, not to be had here):
// which selectors the toolbar shows and whether its sizes are points or pixels.
namespace RichTextBoxToolBar
{
    public class RichTextOptions
    {
        public bool ShowFontSelector { get; set; } = true;

        public bool ShowFontSizeSelector { get; set; } = true;

        public bool ShowGridSelector { get; set; } = true;

        /// <summary>Font sizes listed in points (1/72 inch) rather than WPF pixels (1/96 inch).</summary>
        public bool UsePoints { get; set; }
    }
}
