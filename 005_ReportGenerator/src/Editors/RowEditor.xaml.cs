/*
 * Exposes the settings of one RowElement as bindable properties for the row editor view, with the
 * control as its own DataContext. Each property reads the wrapped element on get and writes into
 * it on set, then raises PropertyChanged under its own name so bound controls refresh. Unlike the
 * column editor, SeparatorColor is passed through as a WPF Color with no hex conversion.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Impression.DB.Graphics;
using Newtonsoft.Json;

namespace ReportGenerator.Editors
{
    /// <summary>
    /// Interaction logic for RowEditor.xaml
    /// </summary>
    public partial class RowEditor : UserControl, INotifyPropertyChanged, IDocumentElementEditor
    {
        /// <summary>
        /// The row being edited; every property dereferences it, so it must be set before bindings
        /// are evaluated.
        /// </summary>
        private RowElement _rowElement;
        public event PropertyChangedEventHandler PropertyChanged;
        public RowEditor(RowElement rowElement)
        {
            InitializeComponent();
            // Assigned before DataContext so that bindings resolving when DataContext is set read
            // the given row instead of null.
            _rowElement = rowElement;
            this.DataContext = this;
        }
        
        /// <summary>
        /// Announcing a new row refreshes only bindings to RowElement itself; the flag and margin
        /// properties are not re-announced.
        /// </summary>
        public RowElement RowElement
        {
            get
            {
                return _rowElement;
            }
            set
            {
                _rowElement = value;
                NotifyPropertyChanged(nameof(RowElement));
            }
        }
        public bool UseSeparator
        {
            get
            {
                return _rowElement.UseSeparator;
            }
            set
            {
                _rowElement.UseSeparator = value;
                NotifyPropertyChanged(nameof(UseSeparator));
            }
        }
        /// <summary>
        /// The thickness is stored as given, with no range check, so zero or negative values reach
        /// the row.
        /// </summary>
        public int SeparatorThickness
        {
            get
            {
                return _rowElement.SeparatorThickness;
            }
            set
            {
                _rowElement.SeparatorThickness = value;
                NotifyPropertyChanged(nameof(SeparatorThickness));
            }
        }
        /// <summary>
        /// Passed to and from the row unchanged, with no string conversion.
        /// </summary>
        public Color SeparatorColor
        {
            get
            {
                return _rowElement.SeparatorColor;
            }
            set
            {
                _rowElement.SeparatorColor = value;
                NotifyPropertyChanged(nameof(SeparatorColor));
            }
        }
        /// <summary>
        /// Each flag setter writes into the element and announces only its own name, so flags do
        /// not refresh one another.
        /// </summary>
        public bool MergePrevious
        {
            get
            {
                return _rowElement.MergePrevious;
            }
            set
            {
                _rowElement.MergePrevious = value;
                NotifyPropertyChanged(nameof(MergePrevious));
            }
        }

        public bool KeepOnOnePage
        {
            get
            {
                return _rowElement.KeepOnOnePage;
            }
            set
            {
                _rowElement.KeepOnOnePage = value;
                NotifyPropertyChanged(nameof(KeepOnOnePage));
            }
        }
        public bool HideWhenAllPropertiesEmpty
        {
            get
            {
                return _rowElement.HideWhenAllPropertiesEmpty;
            }
            set
            {
                _rowElement.HideWhenAllPropertiesEmpty = value;
                NotifyPropertyChanged(nameof(HideWhenAllPropertiesEmpty));
            }
        }

        public bool FitColumnsToContent
        {
            get
            {
                return _rowElement.FitColumnsToContent;
            }
            set
            {
                _rowElement.FitColumnsToContent = value;
                NotifyPropertyChanged(nameof(FitColumnsToContent));
            }
        }

        public bool RandomizeColumns
        {
            get
            {
                return _rowElement.RandomizeColumns;
            }
            set
            {
                _rowElement.RandomizeColumns = value;
                NotifyPropertyChanged(nameof(RandomizeColumns));
            }
        }
        /// <summary>
        /// The null-conditional invoke does nothing when no handler is attached.
        /// </summary>
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        /// <summary>
        /// Margins follow the same write-then-notify pattern, with one name per setter.
        /// </summary>
        public int MarginLeft
        {
            get
            {
                return _rowElement.MarginLeft;
            }
            set
            {
                _rowElement.MarginLeft = value;
                NotifyPropertyChanged(nameof(MarginLeft));
            }
        }
        public int MarginTop
        {
            get
            {
                return _rowElement.MarginTop;
            }
            set
            {
                _rowElement.MarginTop = value;
                NotifyPropertyChanged(nameof(MarginTop));
            }
        }
        public int MarginRight
        {
            get
            {
                return _rowElement.MarginRight;
            }
            set
            {
                _rowElement.MarginRight = value;
                NotifyPropertyChanged(nameof(MarginRight));
            }
        }
        public int MarginBottom
        {
            get
            {
                return _rowElement.MarginBottom;
            }
            set
            {
                _rowElement.MarginBottom = value;
                NotifyPropertyChanged(nameof(MarginBottom));
            }
        }

        private void OnSelectedColorChanged(object sender, RoutedEventArgs e)
        {

        }
    }
}
