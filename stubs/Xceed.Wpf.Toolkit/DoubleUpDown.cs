// Stands in for Xceed.Wpf.Toolkit.DoubleUpDown (Extended.Wpf.Toolkit, not served here).
namespace Xceed.Wpf.Toolkit
{
    public class DoubleUpDown : CommonNumericUpDown<double>
    {
    }
}
