/*
 * Hosts the editor view for a page break. The constructor loads the XAML, makes the control its
 * own DataContext, and keeps the given PageBreakElement in a private field.
 */
using System.Windows;
using System.Windows.Controls;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Impression.DB.Graphics;
using Newtonsoft.Json;

namespace ReportGenerator.Editors
{
    /// <summary>
    /// Interaction logic for PageBreakEditor.xaml
    /// </summary>
    public partial class PageBreakEditor : UserControl
    {
        private PageBreakElement _pageBreakElement;
        public PageBreakEditor(PageBreakElement pageBreakElement)
        {
            InitializeComponent();
            this.DataContext = this;
            _pageBreakElement = pageBreakElement;
        }
    }
}
