using System.Windows;
using System.Windows.Controls;
using Impression.Components;

namespace Impression.Editors.DataEditors.UserControls
{
    /// <summary>A text property; "lines" above 1 makes it a multi-line box. The value is stored when the box loses focus.</summary>
    public class Textfield : LayoutControl
    {
        protected readonly TextBox Box = new TextBox();

        public Textfield(string propertyName, string caption, int lines = 1) : base(propertyName, caption, "text")
        {
            if (lines > 1)
            {
                Box.AcceptsReturn = true;
                Box.TextWrapping = TextWrapping.Wrap;
                Box.MinLines = lines;
                Box.VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
            }
            Box.LostFocus += (s, e) => Store();
            Body.Children.Add(Box);
        }

        public override void UpdateView()
        {
            Box.Text = Data?.GetString(PropertyName, "") ?? "";
        }

        private void Store()
        {
            if (Data == null) return;
            string old = Data.GetString(PropertyName, "");
            if (old == Box.Text) return;
            Data.SetString(PropertyName, Box.Text);
            RaiseDataChanged(Box.Text, old, DataChangeTypes.Text);
        }
    }

    /// <summary>A script or simulation text, edited in a fixed-width multi-line box.</summary>
    public class ScriptField : Textfield
    {
        public ScriptField(string propertyName, string caption) : base(propertyName, caption, 6)
        {
            Box.FontFamily = new System.Windows.Media.FontFamily("Consolas");
        }
    }
}
