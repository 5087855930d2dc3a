/*
 * Exposes the fields of one ColumnElement as bindable properties for the column editor view, with
 * the control acting as its own DataContext. Every property reads from and writes to the wrapped
 * element, so edits go into that element directly. The two color properties convert between the
 * element's hex strings and WPF Color values, and fall back to white on any text they cannot
 * parse. Only the color, margin and ColumnElement setters raise PropertyChanged; the width,
 * border-flag and border-width setters write through silently.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using DocumentFormat.OpenXml.Packaging;
using Impression.DB;
using Impression.DB.Graphics;
using Newtonsoft.Json;

namespace ReportGenerator.Editors
{
    /// <summary>
    /// Interaction logic for ColumnEditor.xaml
    /// </summary>
    public partial class ColumnEditor : UserControl, INotifyPropertyChanged, IDocumentElementEditor
    {
        /// <summary>
        /// The element being edited; every property below dereferences it, so it must be set before
        /// any binding is evaluated.
        /// </summary>
        private ColumnElement _columnElement;
        public event PropertyChangedEventHandler PropertyChanged;
        public ColumnEditor(ColumnElement columnElement)
        {
            InitializeComponent();
            // Assigned before DataContext so that bindings resolving when DataContext is set read
            // the given element instead of a null one.
            _columnElement = columnElement;
            this.DataContext = this;
        }

        /// <summary>
        /// Replacing the element announces only this name; the per-field properties read the new
        /// element the next time a binding queries them.
        /// </summary>
        public ColumnElement ColumnElement
        {
            get
            {
                return _columnElement;
            }
            set
            {
                _columnElement = value;
                NotifyPropertyChanged(nameof(ColumnElement));
            }
        }

        public int ColumnWidth
        {
            get
            {
                return this._columnElement.Width;
            }
            set
            {
                this._columnElement.Width = value;
            }
        }
        /// <summary>
        /// Parses the element's BackgroundColor text. An optional leading '#' is dropped and six
        /// digits are read as red, green and blue pairs. With eight digits the first pair is
        /// skipped and the remaining three pairs are used. For example "#FF8000" becomes R=255,
        /// G=128, B=0. Empty or whitespace text, any other length, or a non-hex digit
        /// (Convert.ToByte throws) yields white.
        /// </summary>
        public Color BackgroundColor
        {
            get
            {
                var bColor = _columnElement.BackgroundColor;
                if (string.IsNullOrWhiteSpace(bColor))
                {
                    return Colors.White;
                }
                if (bColor.StartsWith("#"))
                {
                    bColor = bColor.Substring(1);
                }
                try
                {
                    if (bColor.Length == 6)
                    {
                        var r = Convert.ToByte(bColor.Substring(0, 2), 16);
                        var g = Convert.ToByte(bColor.Substring(2, 2), 16);
                        var b = Convert.ToByte(bColor.Substring(4, 2), 16);
                        return Color.FromRgb(r, g, b);
                    }
                    else if (bColor.Length == 8)
                    {
                        // The first two digits are never read, and Color.FromRgb makes the result
                        // fully opaque.
                        var r = Convert.ToByte(bColor.Substring(2, 2), 16);
                        var g = Convert.ToByte(bColor.Substring(4, 2), 16);
                        var b = Convert.ToByte(bColor.Substring(6, 2), 16);
                        return Color.FromRgb(r, g, b);
                    }
                }
                catch (Exception)
                {
                    return Colors.White;
                }
                return Colors.White;
            }
            set
            {
                // Writes back as '#' plus uppercase two-digit hex for R, G and B with no alpha, so
                // R=255, G=128, B=0 becomes "#FF8000", and a color read from eight digits is saved
                // as six.
                var color = string.Format("#{0:X2}{1:X2}{2:X2}", value.R, value.G, value.B);
                _columnElement.BackgroundColor = color;
                NotifyPropertyChanged(nameof(BackgroundColor));
            }
        }
        public bool ShowBorders
        {
            get
            {
                return _columnElement.ShowBorders;
            }
            set
            {
                _columnElement.ShowBorders = value;
            }
        }
        /// <summary>
        /// Same parsing rules and white fallback as BackgroundColor, applied to the element's
        /// BorderColor text.
        /// </summary>
        public Color BorderColor
        {
            get
            {
                var bColor = _columnElement.BorderColor;
                if (string.IsNullOrWhiteSpace(bColor))
                {
                    return Colors.White;
                }
                if (bColor.StartsWith("#"))
                {
                    bColor = bColor.Substring(1);
                }
                try
                {
                    if (bColor.Length == 6)
                    {
                        var r = Convert.ToByte(bColor.Substring(0, 2), 16);
                        var g = Convert.ToByte(bColor.Substring(2, 2), 16);
                        var b = Convert.ToByte(bColor.Substring(4, 2), 16);
                        return Color.FromRgb(r, g, b);
                    }
                    else if (bColor.Length == 8)
                    {
                        var r = Convert.ToByte(bColor.Substring(2, 2), 16);
                        var g = Convert.ToByte(bColor.Substring(4, 2), 16);
                        var b = Convert.ToByte(bColor.Substring(6, 2), 16);
                        return Color.FromRgb(r, g, b);
                    }
                }
                catch(Exception)
                {
                    return Colors.White;
                }
                return Colors.White;
            }
            set
            {
                // Same six-digit uppercase format as the BackgroundColor setter.
                var color = string.Format("#{0:X2}{1:X2}{2:X2}", value.R, value.G, value.B);
                _columnElement.BorderColor = color;
                NotifyPropertyChanged(nameof(BorderColor));
            }
        }
        /// <summary>
        /// ShowBorders and the four border widths pass straight to the element without raising
        /// PropertyChanged.
        /// </summary>
        public int BorderLeft
        {
            get
            {
                return this._columnElement.BorderLeft;
            }
            set
            {
                this._columnElement.BorderLeft = value;
            }
        }

        public int BorderTop
        {
            get
            {
                return this._columnElement.BorderTop;
            }
            set
            {
                this._columnElement.BorderTop = value;
            }
        }
        public int BorderRight
        {
            get
            {
                return this._columnElement.BorderRight;
            }
            set
            {
                this._columnElement.BorderRight = value;
            }
        }
        public int BorderBottom
        {
            get
            {
                return this._columnElement.BorderBottom;
            }
            set
            {
                this._columnElement.BorderBottom = value;
            }
        }

        /// <summary>
        /// Each margin setter notifies under its own name so bound controls refresh after the
        /// element changes.
        /// </summary>
        public int MarginLeft
        {
            get
            {
                return _columnElement.MarginLeft;
            }
            set
            {
                _columnElement.MarginLeft = value;
                NotifyPropertyChanged(nameof(MarginLeft));
            }
        }
        public int MarginTop
        {
            get
            {
                return _columnElement.MarginTop;
            }
            set
            {
                _columnElement.MarginTop = value;
                NotifyPropertyChanged(nameof(MarginTop));
            }
        }
        public int MarginRight
        {
            get
            {
                return _columnElement.MarginRight;
            }
            set
            {
                _columnElement.MarginRight = value;
                NotifyPropertyChanged(nameof(MarginRight));
            }
        }
        public int MarginBottom
        {
            get
            {
                return _columnElement.MarginBottom;
            }
            set
            {
                _columnElement.MarginBottom = value;
                NotifyPropertyChanged(nameof(MarginBottom));
            }
        }
        protected void NotifyPropertyChanged(string info)
        {
            // The null-conditional call makes raising the event a no-op when nothing is
            // subscribed.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }
    }
}
