/*
 * Several LayoutControl subclasses each edit one typed value in Data: a rectangle (or part of
 * one), a colour, a font and a storyboard location. Each commits when a box loses focus, or when a
 * checkbox is clicked. Store reads the stored value, parses the boxes, and on bad input calls
 * UpdateView to put the stored value back. Otherwise it writes through Data's typed setter and
 * raises DataChanged with the new and old values. Every Store except the font's skips values equal
 * to what is stored.
 */
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Impression.Components;
using Impression.Persistence;
using Rectangle = System.Drawing.Rectangle;

namespace Impression.Editors.DataEditors.UserControls
{
    /// <summary>
    /// A property stored as a rectangle, edited through some of its numbers (named in the order
    /// left/x, top/y, width, height). Numbers that do not parse are put back.
    /// </summary>
    public abstract class RectangleField : LayoutControl
    {
        /// <summary>
        /// Always four boxes, in the order X, Y, Width, Height. The hidden ones are never shown but
        /// still get text from UpdateView.
        /// </summary>
        private readonly TextBox[] _boxes;
        private readonly bool[] _parts;

        protected RectangleField(string propertyName, string caption, bool position, bool size, string[] labels) : base(propertyName, caption, null)
        {
            // Position covers X and Y, size covers Width and Height, so SizeControl gives false,
            // false, true, true.
            _parts = new[] { position, position, size, size };
            var row = new StackPanel { Orientation = Orientation.Horizontal };
            _boxes = new TextBox[4];
            int label = 0;
            for (int i = 0; i < 4; i++)
            {
                _boxes[i] = new TextBox { Width = 50, Margin = new Thickness(0, 0, 6, 0) };
                if (!_parts[i]) continue;
                // Labels are used only for shown boxes, so the array needs one label for each of
                // them, two or four.
                row.Children.Add(new TextBlock { Text = labels[label++], Margin = new Thickness(0, 3, 3, 0) });
                row.Children.Add(_boxes[i]);
                _boxes[i].LostFocus += (s, e) => Store();
            }
            Body.Children.Add(row);
        }

        /// <summary>
        /// With no Data or no stored rectangle, Rectangle.Empty is used, and it shows as 0 in every
        /// box.
        /// </summary>
        private Rectangle Current => Data?.GetRectangle(PropertyName, Rectangle.Empty) ?? Rectangle.Empty;

        public override void UpdateView()
        {
            var r = Current;
            var values = new[] { r.X, r.Y, r.Width, r.Height };
            for (int i = 0; i < 4; i++) _boxes[i].Text = values[i].ToString();
        }

        private void Store()
        {
            if (Data == null) return;
            var old = Current;
            var values = new[] { old.X, old.Y, old.Width, old.Height };
            for (int i = 0; i < 4; i++)
                if (_parts[i] && !int.TryParse(_boxes[i].Text, out values[i])) { UpdateView(); return; }
            var value = new Rectangle(values[0], values[1], values[2], values[3]);
            // Rectangle equality compares all four numbers, so a leave without edits raises
            // nothing.
            if (value == old) return;
            Data.SetRectangle(PropertyName, value);
            RaiseDataChanged(value, old, DataChangeTypes.Default);
        }
    }

    public class PositionControl : RectangleField
    {
        public PositionControl(string propertyName, string caption) : base(propertyName, caption, true, false, new[] { "Left", "Top" }) { }
    }

    public class Offset : RectangleField
    {
        public Offset(string propertyName, string caption) : base(propertyName, caption, true, false, new[] { "X", "Y" }) { }
    }

    public class RectangleControl : RectangleField
    {
        public RectangleControl(string propertyName, string caption) : base(propertyName, caption, true, true, new[] { "Left", "Top", "Width", "Height" }) { }
    }

    public class SizeControl : RectangleField
    {
        public SizeControl(string propertyName, string caption) : base(propertyName, caption, false, true, new[] { "Width", "Height" }) { }
    }

    /// <summary>A colour property, typed as #RRGGBB or #AARRGGBB.</summary>
    public class ColorField : LayoutControl
    {
        private readonly TextBox _box = new TextBox { Width = 90, HorizontalAlignment = HorizontalAlignment.Left };

        public ColorField(string propertyName, string caption) : base(propertyName, caption, null)
        {
            _box.LostFocus += (s, e) => Store();
            Body.Children.Add(_box);
        }

        public override void UpdateView()
        {
            // An empty box means no colour is stored.
            _box.Text = Data?.GetColor(PropertyName, null)?.ToHexString() ?? "";
        }

        private void Store()
        {
            if (Data == null) return;
            string hex = _box.Text.Trim().TrimStart('#');
            // Six digits get an opaque alpha: "#336699" becomes "FF336699".
            if (hex.Length == 6) hex = "FF" + hex;
            // Anything other than eight hex digits, e.g. "abc", is put back from the stored
            // colour.
            if (hex.Length != 8 || !uint.TryParse(hex, System.Globalization.NumberStyles.HexNumber, null, out uint argb)) { UpdateView(); return; }
            var old = Data.GetColor(PropertyName, null);
            // The unchecked cast keeps the bits, so FF336699, which is above int.MaxValue, becomes
            // a negative int with alpha FF.
            var value = new ColorData(System.Drawing.Color.FromArgb(unchecked((int)argb)));
            // Colours are compared by hex string; with no stored colour, any valid entry is
            // stored.
            if (old != null && old.ToHexString() == value.ToHexString()) return;
            Data.SetColor(PropertyName, value);
            RaiseDataChanged(value, old, DataChangeTypes.Default);
        }
    }

    /// <summary>A font property: family, size, bold and italic.</summary>
    public class FontPicker : LayoutControl
    {
        private readonly ComboBox _family = new ComboBox { IsEditable = true, Width = 180 };
        private readonly TextBox _size = new TextBox { Width = 40, Margin = new Thickness(6, 0, 0, 0) };
        private readonly CheckBox _bold = new CheckBox { Content = "Bold", Margin = new Thickness(6, 3, 0, 0) };
        private readonly CheckBox _italic = new CheckBox { Content = "Italic", Margin = new Thickness(6, 3, 0, 0) };
        /// <summary>
        /// Set while UpdateView fills the controls, so Store returns at once during that time.
        /// </summary>
        private bool _updating;

        /// <summary>
        /// With no property name and no caption, no label is shown, and the picker works through
        /// SelectedFont alone.
        /// </summary>
        public FontPicker() : this("", "") { }

        public FontPicker(string propertyName, string caption) : base(propertyName, caption, null)
        {
            // Installed families are listed sorted by name; the box is editable, so any other name
            // can be typed.
            foreach (var family in System.Windows.Media.Fonts.SystemFontFamilies.Select(f => f.Source).OrderBy(f => f))
                _family.Items.Add(family);
            var row = new StackPanel { Orientation = Orientation.Horizontal };
            row.Children.Add(_family);
            row.Children.Add(_size);
            row.Children.Add(_bold);
            row.Children.Add(_italic);
            Body.Children.Add(row);
            _family.LostFocus += (s, e) => Store();
            _size.LostFocus += (s, e) => Store();
            _bold.Click += (s, e) => Store();
            _italic.Click += (s, e) => Store();
        }

        /// <summary>The font shown, also where no property is bound.</summary>
        public FontData SelectedFont { get; private set; }

        public override void UpdateView()
        {
            _updating = true;
            // When Data holds no font, or there is no Data, the previous SelectedFont is kept.
            SelectedFont = Data?.GetFont(PropertyName, SelectedFont) ?? SelectedFont;
            _family.Text = SelectedFont?.FamilyName ?? "";
            _size.Text = SelectedFont?.EmSize.ToString() ?? "";
            _bold.IsChecked = SelectedFont?.Bold ?? false;
            _italic.IsChecked = SelectedFont?.Italic ?? false;
            _updating = false;
        }

        private void Store()
        {
            if (_updating) return;
            // The size must parse as a positive number; "0" or "-3" puts the stored font back.
            if (!double.TryParse(_size.Text, out double size) || size <= 0) { UpdateView(); return; }
            var old = SelectedFont;
            // Stretch, colour and underline are not edited here and carry over from the old font,
            // or default when there is none.
            var value = new FontData(_family.Text, size,
                _bold.IsChecked == true ? FontData.FontWeights.Bold : FontData.FontWeights.Normal,
                _italic.IsChecked == true ? FontData.FontStyles.Italic : FontData.FontStyles.Normal,
                old?.FontStretch ?? FontData.FontStretches.Normal, old?.FontColor, old?.Underline ?? false);
            // SelectedFont is updated before the Data check, so an unbound picker still exposes
            // the font chosen.
            SelectedFont = value;
            if (Data == null) return;
            Data.SetFont(PropertyName, value);
            // There is no equality check, so every commit raises DataChanged, even when nothing
            // changed.
            RaiseDataChanged(value, old, DataChangeTypes.Default);
        }
    }

    /// <summary>A storyboard location (start, and for a range also end) given by storyboard id.</summary>
    public class LocationField : LayoutControl
    {
        private readonly TextBox _start = new TextBox();
        private readonly TextBox _end = new TextBox();

        public LocationField(string propertyName, string caption, bool range) : base(propertyName, caption, null)
        {
            Body.Children.Add(_start);
            // A start edit keeps the stored end, and an end edit keeps the stored start.
            _start.LostFocus += (s, e) => Store(_start.Text, Current.EndPoint, DataChangeTypes.AssetChangeStart);
            // Without a range the end box is never shown, though UpdateView still writes its text.
            if (!range) return;
            Body.Children.Add(_end);
            _end.LostFocus += (s, e) => Store(Current.StartPoint, _end.Text, DataChangeTypes.AssetChangeEnd);
        }

        private LocationData Current => Data?.GetLocation(PropertyName, null) ?? new LocationData("", "", "");

        public override void UpdateView()
        {
            _start.Text = Current.StartPoint ?? "";
            _end.Text = Current.EndPoint ?? "";
        }

        private void Store(string start, string end, DataChangeTypes changeType)
        {
            if (Data == null) return;
            var old = Current;
            // Nothing is written or raised when the start and end equal the stored ones.
            if (old.StartPoint == start && old.EndPoint == end) return;
            // The stored jump point is carried over unchanged.
            var value = new LocationData(start, end, old.JumpPoint);
            Data.SetLocation(PropertyName, value);
            RaiseDataChanged(value.Clone(), old, changeType);
        }
    }
}
