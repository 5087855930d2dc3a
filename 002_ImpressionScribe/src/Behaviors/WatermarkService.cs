/*
 * Declares a string attached property, Watermark, with get and set helpers that take any
 * UIElement.
 */
using System.Windows;

namespace ImpressionScribe.Behaviors
{
    public static class WatermarkService
    {
        /// <summary>
        /// Defaults to an empty string. Because it is marked Inherits, a value set on a container
        /// reaches descendants that set none of their own.
        /// </summary>
        public static readonly DependencyProperty WatermarkProperty =
            DependencyProperty.RegisterAttached(
                "Watermark",
                typeof(string),
                typeof(WatermarkService),
                new FrameworkPropertyMetadata(string.Empty, FrameworkPropertyMetadataOptions.Inherits));

        public static void SetWatermark(UIElement element, string value)
        {
            element.SetValue(WatermarkProperty, value);
        }

        public static string GetWatermark(UIElement element)
        {
            return (string)element.GetValue(WatermarkProperty);
        }
    }
}
