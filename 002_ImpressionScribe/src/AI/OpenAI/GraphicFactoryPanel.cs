using System;
using System.IO;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using Impression.Editors.DataEditors;
using Microsoft.Win32;
using OpenAI.Images;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// The side panel that makes graphics from a description with the session's image model and saves them as
    /// PNG files. Scratch graphics are written beside the production file under the "__SCRATCH__" prefix.
    /// </summary>
    public sealed class GraphicFactoryPanel : UserControl
    {
        public const string ScratchPrefix = "__SCRATCH__";

        private readonly TextBox _prompt = new TextBox { AcceptsReturn = true, TextWrapping = TextWrapping.Wrap, MinHeight = 80, Margin = new Thickness(0, 4, 0, 4) };
        private readonly Button _generate = new Button { Content = "Generate", Padding = new Thickness(12, 4, 12, 4), Margin = new Thickness(0, 0, 6, 0) };
        private readonly Button _save = new Button { Content = "Save as...", Padding = new Thickness(12, 4, 12, 4), IsEnabled = false, Margin = new Thickness(0, 0, 6, 0) };
        private readonly Button _close = new Button { Content = "Close", Padding = new Thickness(12, 4, 12, 4) };
        private readonly TextBlock _status = new TextBlock { TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 4, 0, 4) };
        private readonly Image _preview = new Image { MaxHeight = 400, Margin = new Thickness(0, 4, 0, 0) };
        private CancellationTokenSource _cts;
        private byte[] _png;

        public GraphicFactoryPanel(OpenAiSession session, global::OpenAI.OpenAIClient client)
        {
            Session = session;
            var buttons = new StackPanel { Orientation = Orientation.Horizontal };
            buttons.Children.Add(_generate);
            buttons.Children.Add(_save);
            buttons.Children.Add(_close);
            var panel = new StackPanel { Margin = new Thickness(8) };
            panel.Children.Add(new TextBlock { Text = "Graphic Factory", FontWeight = FontWeights.Bold });
            panel.Children.Add(new TextBlock { Text = "Describe the graphic:" });
            panel.Children.Add(_prompt);
            panel.Children.Add(buttons);
            panel.Children.Add(_status);
            panel.Children.Add(_preview);
            Content = new ScrollViewer { Content = panel, VerticalScrollBarVisibility = ScrollBarVisibility.Auto };
            _generate.Click += async (s, e) => await GenerateAsync();
            _save.Click += (s, e) => Save();
            _close.Click += (s, e) => CloseRequested?.Invoke(this, EventArgs.Empty);
        }

        public event DataChangedEventHandler DataChanged;
        public event EventHandler CloseRequested;

        public OpenAiSession Session { get; }
        public bool IsRunning => _cts != null;

        public static bool IsScratchFilename(string filename)
            => Path.GetFileName(filename ?? string.Empty).StartsWith(ScratchPrefix, StringComparison.OrdinalIgnoreCase);

        /// <summary>The production name of a scratch file ("__SCRATCH__map.png" gives "map.png"); other names as given.</summary>
        public static string GetOriginalFilename(string filename)
        {
            if (!IsScratchFilename(filename)) return filename;
            var name = Path.GetFileName(filename);
            return filename.Substring(0, filename.Length - name.Length) + name.Substring(ScratchPrefix.Length);
        }

        public void CancelGeneration() => _cts?.Cancel();

        public void Shutdown()
        {
            CancelGeneration();
            DataChanged = null;
            CloseRequested = null;
        }

        private async System.Threading.Tasks.Task GenerateAsync()
        {
            if (IsRunning || string.IsNullOrWhiteSpace(_prompt.Text) || Session?.Images == null) return;
            _cts = new CancellationTokenSource();
            _generate.IsEnabled = false;
            _status.Text = "Generating...";
            try
            {
                var options = new ImageGenerationOptions { Quality = LessonMediaSettings.GraphicsQuality, Size = GeneratedImageSize.W1024xH1024 };
                var results = await Session.Images.GenerateImageResultsAsync(_prompt.Text.Trim(), 1, options, null, _cts.Token);
                _png = results.Count > 0 ? results[0].PngBytes : null;
                _preview.Source = _png == null ? null : results[0].PreviewImage;
                _save.IsEnabled = _png != null;
                _status.Text = _png == null ? "No image was returned." : "Done.";
            }
            catch (OperationCanceledException) { _status.Text = "Canceled."; }
            catch (Exception ex) { _status.Text = ex.Message; }
            finally
            {
                _cts.Dispose();
                _cts = null;
                _generate.IsEnabled = true;
            }
        }

        private void Save()
        {
            if (_png == null) return;
            var dialog = new SaveFileDialog { Filter = "PNG image (*.png)|*.png", FileName = "graphic.png" };
            if (dialog.ShowDialog(Window.GetWindow(this)) != true) return;
            File.WriteAllBytes(dialog.FileName, _png);
            _status.Text = "Saved " + Path.GetFileName(dialog.FileName) + ".";
        }
    }
}
