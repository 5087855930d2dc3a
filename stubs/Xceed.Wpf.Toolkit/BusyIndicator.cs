// Stands in for Xceed.Wpf.Toolkit.BusyIndicator (Extended.Wpf.Toolkit, not served here); written for 002 (scribe):
// shows its content, and while IsBusy lays a veil with BusyContent (in BusyContentTemplate) over it and blocks input to it.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;

namespace Xceed.Wpf.Toolkit
{
    public class BusyIndicator : ContentControl
    {
        public static readonly DependencyProperty IsBusyProperty =
            DependencyProperty.Register(nameof(IsBusy), typeof(bool), typeof(BusyIndicator), new PropertyMetadata(false));

        public static readonly DependencyProperty BusyContentProperty =
            DependencyProperty.Register(nameof(BusyContent), typeof(object), typeof(BusyIndicator), new PropertyMetadata("Please wait..."));

        public static readonly DependencyProperty BusyContentTemplateProperty =
            DependencyProperty.Register(nameof(BusyContentTemplate), typeof(DataTemplate), typeof(BusyIndicator), new PropertyMetadata(null));

        public DataTemplate BusyContentTemplate
        {
            get => (DataTemplate)GetValue(BusyContentTemplateProperty);
            set => SetValue(BusyContentTemplateProperty, value);
        }

        public bool IsBusy
        {
            get => (bool)GetValue(IsBusyProperty);
            set => SetValue(IsBusyProperty, value);
        }

        public object BusyContent
        {
            get => GetValue(BusyContentProperty);
            set => SetValue(BusyContentProperty, value);
        }

        /// <summary>
        /// The veil appears as soon as IsBusy turns true and holds only BusyContent. Xceed's
        /// BusyIndicator waits for DisplayAfter, a tenth of a second by default, and shows a
        /// progress bar with the message. This stub has neither.
        /// </summary>
        public BusyIndicator()
        {
            var grid = new FrameworkElementFactory(typeof(Grid));
            var content = new FrameworkElementFactory(typeof(ContentPresenter));
            content.SetValue(ContentPresenter.ContentProperty, new TemplateBindingExtension(ContentProperty));
            content.SetValue(ContentPresenter.ContentTemplateProperty, new TemplateBindingExtension(ContentTemplateProperty));
            content.SetBinding(IsEnabledProperty, new Binding(nameof(IsBusy)) { RelativeSource = RelativeSource.TemplatedParent, Converter = new InverseConverter() });
            var veil = new FrameworkElementFactory(typeof(Border));
            veil.SetValue(Border.BackgroundProperty, new SolidColorBrush(Color.FromArgb(0x80, 0xFF, 0xFF, 0xFF)));
            veil.SetBinding(VisibilityProperty, new Binding(nameof(IsBusy)) { RelativeSource = RelativeSource.TemplatedParent, Converter = new BooleanToVisibilityConverter() });
            var message = new FrameworkElementFactory(typeof(ContentPresenter));
            message.SetValue(ContentPresenter.ContentProperty, new TemplateBindingExtension(BusyContentProperty));
            message.SetValue(ContentPresenter.ContentTemplateProperty, new TemplateBindingExtension(BusyContentTemplateProperty));
            message.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Center);
            message.SetValue(VerticalAlignmentProperty, VerticalAlignment.Center);
            veil.AppendChild(message);
            grid.AppendChild(content);
            grid.AppendChild(veil);
            Template = new ControlTemplate(typeof(BusyIndicator)) { VisualTree = grid };
        }

        private sealed class InverseConverter : IValueConverter
        {
            public object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture) => !(value is bool b && b);
            public object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture) => !(value is bool b && b);
        }
    }
}
