/*
 * Binds a yes/no, a whole-number and a text-choice property of Data to a WPF control. Each field
 * works the same way: UpdateView reads the value named by PropertyName into the control, and Store
 * writes the control's value back and passes the new and old values to RaiseDataChanged. The check
 * box and combo box fields set a flag around UpdateView so that changes made while loading are not
 * stored.
 */
using System.Windows.Controls;
using Impression.Components;

namespace Impression.Editors.DataEditors.UserControls
{
    /// <summary>A yes/no property.</summary>
    public class CheckboxField : LayoutControl
    {
        private readonly CheckBox _box = new CheckBox();
        /// <summary>
        /// True only inside UpdateView, so Store skips any event raised while the stored value is
        /// being loaded into the box.
        /// </summary>
        private bool _updating;

        public CheckboxField(string propertyName, string caption) : base(propertyName, caption, null)
        {
            _box.Click += (s, e) => Store();
            Body.Children.Add(_box);
        }

        public override void UpdateView()
        {
            _updating = true;
            _box.IsChecked = Data?.GetBoolean(PropertyName, false) ?? false;
            _updating = false;
        }

        private void Store()
        {
            if (Data == null || _updating) return;
            // IsChecked is a nullable bool, so an indeterminate state is stored as false. No
            // equality test is made here, so each click raises a change.
            bool old = Data.GetBoolean(PropertyName, false), value = _box.IsChecked == true;
            Data.SetBoolean(PropertyName, value);
            RaiseDataChanged(value, old, DataChangeTypes.Default);
        }
    }

    /// <summary>A whole-number property; text that is not a number is put back.</summary>
    public class NumberField : LayoutControl
    {
        private readonly TextBox _box = new TextBox { Width = 80, HorizontalAlignment = System.Windows.HorizontalAlignment.Left };

        public NumberField(string propertyName, string caption) : base(propertyName, caption, null)
        {
            _box.LostFocus += (s, e) => Store();
            Body.Children.Add(_box);
        }

        public override void UpdateView()
        {
            _box.Text = (Data?.GetInt(PropertyName, 0) ?? 0).ToString();
        }

        private void Store()
        {
            if (Data == null) return;
            int old = Data.GetInt(PropertyName, 0);
            // Text that fails to parse, such as "12a" or a value beyond int range, makes
            // UpdateView put back the stored number, for example 5, and nothing is raised.
            if (!int.TryParse(_box.Text, out int value)) { UpdateView(); return; }
            if (value == old) return;
            Data.SetInt(PropertyName, value);
            RaiseDataChanged(value, old, DataChangeTypes.Default);
        }
    }

    /// <summary>A choice among the &lt;Option&gt; values of a Selector or RadioGroup (stored as text).</summary>
    public class SelectorField : LayoutControl
    {
        private readonly ComboBox _box = new ComboBox();
        private bool _updating;

        public SelectorField(string propertyName, string caption, System.Collections.Generic.IEnumerable<string> options) : base(propertyName, caption, null)
        {
            foreach (var option in options) _box.Items.Add(option);
            _box.SelectionChanged += (s, e) => Store();
            Body.Children.Add(_box);
        }

        public override void UpdateView()
        {
            _updating = true;
            // Assigning SelectedItem raises SelectionChanged, and _updating keeps that event from
            // being stored.
            _box.SelectedItem = Data?.GetString(PropertyName, "");
            _updating = false;
        }

        private void Store()
        {
            // With no selection nothing is stored, so the property is never cleared to an empty
            // string from here.
            if (Data == null || _updating || _box.SelectedItem == null) return;
            string old = Data.GetString(PropertyName, ""), value = (string)_box.SelectedItem;
            if (old == value) return;
            Data.SetString(PropertyName, value);
            RaiseDataChanged(value, old, DataChangeTypes.Default);
        }
    }
}
