/*
 * Dialog that edits two glossary settings, an enabled flag and a link mode, held in a persisted
 * properties collection. Edits go into a clone, so the caller's collection stays untouched until
 * the save callback succeeds. Then Values points to the clone and the dialog closes with a true
 * result.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Impression.Persistence;

namespace ImpressionScribe.Dialogs
{
    public partial class GlossaryRuntimeSettings : Window
    {
        private readonly Action<PersistedPropertiesCollection> save;
        public PersistedPropertiesCollection Values { get; private set; }
        public GlossaryRuntimeSettings() : this(new PersistedPropertiesCollection("Glossary"), null) { }
        public GlossaryRuntimeSettings(PersistedPropertiesCollection values, Action<PersistedPropertiesCollection> save)
        {
            Values = values;
            this.save = save;
            InitializeComponent();
            enabled.IsChecked = values.GetBoolean("Enabled", true);
            mode.SelectedValue = values.GetString("LinkMode", "storyboard");
            // A stored link mode that matches none of the choices leaves nothing selected, so the
            // third item is selected instead.
            if (mode.SelectedIndex < 0) mode.SelectedIndex = 2;
        }
        private void OnApply(object sender, RoutedEventArgs e)
        {
            var updated = (PersistedPropertiesCollection)Values.Clone();
            updated.SetBoolean("Enabled", enabled.IsChecked == true, EncodingTypes.None);
            updated.SetString("LinkMode", (string)mode.SelectedValue, EncodingTypes.None);
            // Any DataFile entry is removed from the clone, so the saved collection never carries
            // one.
            updated.Remove("DataFile");
            // If save throws, Values keeps the old collection and the dialog stays open showing
            // the error.
            try { save?.Invoke(updated); Values = updated; DialogResult = true; }
            catch (Exception ex) { MessageBox.Show(this, ex.Message, "Unable to apply runtime settings", MessageBoxButton.OK, MessageBoxImage.Error); }
        }
    }
}
