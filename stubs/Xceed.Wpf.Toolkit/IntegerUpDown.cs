// Stands in for Xceed.Wpf.Toolkit.IntegerUpDown (Extended.Wpf.Toolkit, not served here); written for 002 (scribe).
namespace Xceed.Wpf.Toolkit
{
    public class IntegerUpDown : CommonNumericUpDown<int>
    {
    }
}
