/*
 * Dialog that shows JSON text for editing and passes the edited text to a caller-supplied callback
 * on Apply. The dialog closes with a true result only if the callback returns without throwing.
 */
using System;
using System.Windows;

namespace ImpressionScribe.Dialogs
{
    public partial class GlossaryJsonEditor : Window
    {
        private readonly Action<string> apply;
        /// <summary>
        /// With no callback, Apply just closes the dialog with a true result.
        /// </summary>
        public GlossaryJsonEditor() : this(string.Empty, null) { }
        public GlossaryJsonEditor(string json, Action<string> apply)
        {
            this.apply = apply;
            InitializeComponent();
            jsonText.Text = json;
        }
        private void OnApply(object sender, RoutedEventArgs e)
        {
            // An exception from the callback keeps the dialog open and shows its message.
            try { apply?.Invoke(jsonText.Text); DialogResult = true; }
            catch (Exception ex) { MessageBox.Show(this, ex.Message, "Unable to apply JSON", MessageBoxButton.OK, MessageBoxImage.Error); }
        }
    }
}
