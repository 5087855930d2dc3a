using System.Windows;

namespace ImpressionScribe.Converters
{
    /// <summary>
    /// The inverse boolean to visibility converter.
    /// </summary>
    public sealed class InverseBooleanToVisibilityConverter : BooleanConverter<Visibility>
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="InverseBooleanToVisibilityConverter"/> class.
        /// </summary>
        public InverseBooleanToVisibilityConverter()
            : base(Visibility.Collapsed, Visibility.Visible)
        {
        }
    }
}
