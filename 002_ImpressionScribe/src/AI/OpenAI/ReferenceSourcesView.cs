/*
 * Builds the WPF pieces that show a generation's reference-source report to the author: a compact
 * chat row and a details window. The row's "Details…" link calls Show, which passes the report's
 * details text, a dated default file name and the owning window to ShowText. ShowText builds a
 * modeless window holding the text read-only, with buttons to copy it to the clipboard, save it as
 * UTF-8 text, or close. Copy and save errors are caught and reported in a message box, not thrown.
 */
using System;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Microsoft.Win32;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// The visible record of the reference sources a generation was based on,
    /// meant for the author. The details can be copied or saved as they are.
    /// </summary>
    public static class ReferenceSourcesView
    {
        /// <summary>
        /// The chat row for a report: an icon and the report's summary line,
        /// with "Details…" opening the full report.
        /// </summary>
        public static UIElement CreateChatRow(ReferenceUseReport report)
        {
            // Two columns: an Auto column sized to the icon, and a star column that takes the rest
            // of the width so the summary can wrap.
            var grid = new Grid() { Margin = new Thickness(0, 5, 0, 5), HorizontalAlignment = HorizontalAlignment.Stretch };
            grid.ColumnDefinitions.Add(new ColumnDefinition() { Width = GridLength.Auto });
            grid.ColumnDefinitions.Add(new ColumnDefinition() { Width = new GridLength(1, GridUnitType.Star) });

            // The icon is loaded from a pack URI inside the ImpressionScribe assembly, so the
            // image must be built into it as a resource at that path.
            var icon = new Image()
            {
                Width = 14,
                Height = 14,
                Stretch = Stretch.Uniform,
                Margin = new Thickness(0, 2, 6, 0),
                VerticalAlignment = VerticalAlignment.Top,
                Source = new BitmapImage(new Uri(
                    "pack://application:,,,/ImpressionScribe;component/AI/OpenAI/Images/icon_bot.png",
                    UriKind.Absolute)),
            };
            grid.Children.Add(icon);

            var text = new TextBlock() { TextWrapping = TextWrapping.Wrap };
            text.Inlines.Add(new Run("Sources: ") { FontWeight = FontWeights.SemiBold });
            // The trailing space separates the summary from the link that follows it in the same
            // wrapped text.
            text.Inlines.Add(new Run(report.Summary + " "));
            var link = new Hyperlink(new Run("Details…"))
            {
                ToolTip = "The passages used, the others found, and the searches made (for the author only)",
            };
            // The owner is looked up when the link is clicked, not when the row is built, so it is
            // the window hosting the row at that moment. If there is none, ShowText centres on the
            // screen.
            link.Click += (s, e) => Show(report, Window.GetWindow(text));
            text.Inlines.Add(link);
            Grid.SetColumn(text, 1);
            grid.Children.Add(text);

            return grid;
        }

        /// <summary>
        /// Opens the report's details in a window from which they can be copied or saved.
        /// </summary>
        public static void Show(ReferenceUseReport report, Window owner)
        {
            // Colons are not allowed in Windows file names, so the hour and minute in the default
            // name are joined with a hyphen.
            ShowText(
                "Sources",
                "For the author: the reference passages this result is based on. Learner-facing text does not mention them.",
                report.Details,
                "Save the sources",
                "Sources " + report.Started.ToString("yyyy-MM-dd HH-mm") + ".txt",
                owner);
        }

        /// <summary>Shows plain text (a details report) in a readable, copyable window.</summary>
        public static void ShowText(string title, string note, string details, string saveTitle, string saveName, Window owner)
        {
            // A read-only TextBox keeps a visible caret and allows selection, so part of the text
            // can be copied. Horizontal scrolling is off, so long lines wrap instead.
            var body = new TextBox()
            {
                Text = details,
                IsReadOnly = true,
                IsReadOnlyCaretVisible = true,
                TextWrapping = TextWrapping.Wrap,
                AcceptsReturn = true,
                VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
                FontFamily = new FontFamily("Consolas, Segoe UI"),
                FontSize = 12.5,
                Padding = new Thickness(8),
                BorderThickness = new Thickness(1),
                BorderBrush = new SolidColorBrush(Color.FromRgb(0xD5, 0xDE, 0xE3)),
            };

            var copy = new Button() { Content = "Copy all", Padding = new Thickness(14, 5, 14, 5), Margin = new Thickness(0, 0, 8, 0) };
            var save = new Button() { Content = "Save as…", Padding = new Thickness(14, 5, 14, 5), Margin = new Thickness(0, 0, 8, 0) };
            // IsCancel makes Escape click this button, which closes the window.
            var close = new Button() { Content = "Close", Padding = new Thickness(14, 5, 14, 5), IsCancel = true };
            var buttons = new StackPanel()
            {
                Orientation = Orientation.Horizontal,
                HorizontalAlignment = HorizontalAlignment.Right,
                Margin = new Thickness(0, 10, 0, 0),
            };
            buttons.Children.Add(copy);
            buttons.Children.Add(save);
            buttons.Children.Add(close);

            var header = new TextBlock()
            {
                Text = note,
                Foreground = new SolidColorBrush(Color.FromRgb(0x5E, 0x6F, 0x7A)),
                TextWrapping = TextWrapping.Wrap,
                Margin = new Thickness(0, 0, 0, 8),
            };

            var content = new DockPanel() { Margin = new Thickness(12) };
            DockPanel.SetDock(header, Dock.Top);
            DockPanel.SetDock(buttons, Dock.Bottom);
            content.Children.Add(header);
            content.Children.Add(buttons);
            // The body is added last so that, with the DockPanel's default last-child fill, it
            // takes the space left between the header and the buttons.
            content.Children.Add(body);

            var window = new Window()
            {
                Title = title,
                Content = content,
                Width = 820,
                Height = 640,
                MinWidth = 420,
                MinHeight = 300,
                WindowStartupLocation = owner != null ? WindowStartupLocation.CenterOwner : WindowStartupLocation.CenterScreen,
                ShowInTaskbar = false,
                Background = Brushes.White,
            };
            // Setting an owner keeps the window above its owner and lets CenterOwner place it.
            if (owner != null)
            {
                window.Owner = owner;
            }

            // Both handlers use the captured details string, not the TextBox contents.
            copy.Click += (s, e) =>
            {
                try
                {
                    Clipboard.SetText(details);
                }
                catch (Exception ex)
                {
                    // Any clipboard failure, such as the clipboard being held by another process,
                    // becomes a message instead of an unhandled exception.
                    AiMessageBox.Show(window, "The text could not be copied: " + ex.Message, title, MessageBoxButton.OK, MessageBoxImage.None);
                }
            };

            save.Click += (s, e) =>
            {
                var dialog = new SaveFileDialog()
                {
                    Title = saveTitle,
                    Filter = "Text file (*.txt)|*.txt|All files (*.*)|*.*",
                    FileName = saveName,
                    OverwritePrompt = true,
                };
                // ShowDialog returns a nullable bool, so this check treats both false and null as
                // a cancel.
                if (dialog.ShowDialog(window) != true)
                {
                    return;
                }
                try
                {
                    // UTF8Encoding(true) writes a byte-order mark, so editors detect the encoding.
                    File.WriteAllText(dialog.FileName, details, new UTF8Encoding(true));
                }
                catch (Exception ex)
                {
                    AiMessageBox.Show(window, "The file could not be saved: " + ex.Message, title, MessageBoxButton.OK, MessageBoxImage.None);
                }
            };

            close.Click += (s, e) => window.Close();

            // Show is modeless: it returns at once, and several details windows can be open
            // together.
            window.Show();
        }
    }
}
