// Stands in for Xceed.Wpf.Toolkit's numeric up-down base (Extended.Wpf.Toolkit, not served here): a text box
// with up/down buttons editing a nullable number, with the members the suite uses (Value, Minimum, Increment).
using System;
using System.Globalization;
using System.Numerics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace Xceed.Wpf.Toolkit
{
    public abstract class CommonNumericUpDown<T> : ContentControl where T : struct, INumber<T>
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(
            nameof(Value), typeof(T?), typeof(CommonNumericUpDown<T>),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnValueChanged, CoerceValue));

        /// <summary>
        /// Only Minimum bounds Value in this stub: there is no Maximum, and Minimum starts as null.
        /// Xceed's up-down controls default Minimum and Maximum to the type's smallest and largest
        /// values.
        /// </summary>
        public static readonly DependencyProperty MinimumProperty = DependencyProperty.Register(
            nameof(Minimum), typeof(T?), typeof(CommonNumericUpDown<T>), new PropertyMetadata(null, OnMinimumChanged));

        public static readonly DependencyProperty IncrementProperty = DependencyProperty.Register(
            nameof(Increment), typeof(T?), typeof(CommonNumericUpDown<T>), new PropertyMetadata((T?)T.One));

        private readonly TextBox _textBox = new TextBox { VerticalContentAlignment = VerticalAlignment.Center };

        protected CommonNumericUpDown()
        {
            var up = new RepeatButton { Content = "\u25B4", Padding = new Thickness(2, 0, 2, 0), FontSize = 8 };
            var down = new RepeatButton { Content = "\u25BE", Padding = new Thickness(2, 0, 2, 0), FontSize = 8 };
            up.Click += (s, e) => Step(true);
            down.Click += (s, e) => Step(false);
            var buttons = new UniformGrid { Rows = 2, Columns = 1 };
            buttons.Children.Add(up);
            buttons.Children.Add(down);
            DockPanel.SetDock(buttons, Dock.Right);
            var panel = new DockPanel();
            panel.Children.Add(buttons);
            panel.Children.Add(_textBox);
            Content = panel;

            _textBox.LostFocus += (s, e) => CommitText();
            _textBox.PreviewKeyDown += (s, e) =>
            {
                if (e.Key == Key.Enter) { CommitText(); e.Handled = true; }
                else if (e.Key == Key.Up) { Step(true); e.Handled = true; }
                else if (e.Key == Key.Down) { Step(false); e.Handled = true; }
            };
        }

        public T? Value
        {
            get { return (T?)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        public T? Minimum
        {
            get { return (T?)GetValue(MinimumProperty); }
            set { SetValue(MinimumProperty, value); }
        }

        public T? Increment
        {
            get { return (T?)GetValue(IncrementProperty); }
            set { SetValue(IncrementProperty, value); }
        }

        private void Step(bool up)
        {
            T step = Increment ?? T.One;
            T current = Value ?? Minimum ?? T.Zero;
            Value = up ? current + step : current - step;
        }

        private void CommitText()
        {
            string text = _textBox.Text?.Trim();
            if (string.IsNullOrEmpty(text))
            {
                Value = null;
            }
            else if (T.TryParse(text, NumberStyles.Number, CultureInfo.CurrentCulture, out T parsed))
            {
                Value = parsed;
            }
            ShowValue();
        }

        private void ShowValue()
        {
            _textBox.Text = Value.HasValue ? Value.Value.ToString(null, CultureInfo.CurrentCulture) : string.Empty;
        }

        private static object CoerceValue(DependencyObject d, object baseValue)
        {
            var control = (CommonNumericUpDown<T>)d;
            if (baseValue is T value && control.Minimum.HasValue && value < control.Minimum.Value)
            {
                return control.Minimum.Value;
            }
            return baseValue;
        }

        private static void OnValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((CommonNumericUpDown<T>)d).ShowValue();
        }

        private static void OnMinimumChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            d.CoerceValue(ValueProperty);
        }
    }
}
