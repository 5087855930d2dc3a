/*
 * An abstract control edits one asset property of Data. It shows a file row with a browse button,
 * a description box and an optional width/height row. Each box commits when it loses focus;
 * browsing commits right after the dialog closes. Every commit goes through Store, which clones
 * the stored asset, applies one edit, and writes and reports only when a field differs. UpdateView
 * fills the boxes from the stored asset, or from an empty one. The subclasses only fix the content
 * type and the open-file filter.
 */
using System.Windows;
using System.Windows.Controls;
using Impression.Components;
using Impression.Persistence;

namespace Impression.Editors.DataEditors.UserControls
{
    /// <summary>
    /// An asset property (a file with its description): the file name is typed or chosen, the
    /// description typed; with ShowDimensions also the media width and height. Each edit stores
    /// a new asset and reports the old and new one.
    /// </summary>
    public abstract class AssetPicker : LayoutControl
    {
        private readonly TextBox _file = new TextBox();
        private readonly TextBox _description = new TextBox();
        private readonly TextBox _width = new TextBox { Width = 60 };
        private readonly TextBox _height = new TextBox { Width = 60, Margin = new Thickness(6, 0, 0, 0) };
        /// <summary>
        /// Starts collapsed, so the width and height boxes appear only after ShowDimensions is set
        /// to true.
        /// </summary>
        private readonly StackPanel _dimensions = new StackPanel { Orientation = Orientation.Horizontal, Visibility = Visibility.Collapsed };
        /// <summary>
        /// Given to OpenFileDialog.Filter as pipe-separated pairs of label and patterns.
        /// </summary>
        private readonly string _filter;

        protected AssetPicker(string propertyName, string caption, string contentType, string filter) : base(propertyName, caption, contentType)
        {
            _filter = filter;
            var browse = new Button { Content = "...", Width = 26, Margin = new Thickness(4, 0, 0, 0) };
            browse.Click += (s, e) => Browse();
            var fileRow = new DockPanel();
            DockPanel.SetDock(browse, Dock.Right);
            fileRow.Children.Add(browse);
            fileRow.Children.Add(_file);
            Body.Children.Add(fileRow);
            Body.Children.Add(_description);
            _dimensions.Children.Add(_width);
            _dimensions.Children.Add(_height);
            Body.Children.Add(_dimensions);
            // Every focus exit commits, and Store's equality check keeps a leave without edits
            // from raising a change.
            _file.LostFocus += (s, e) => Store(a => a.Filename = _file.Text, DataChangeTypes.AssetChangeFilename);
            _description.LostFocus += (s, e) => Store(a => a.Description = _description.Text, DataChangeTypes.AssetChangeDescription);
            // Both boxes commit together, because StoreDimensions needs both numbers for the one
            // dimensions change type.
            _width.LostFocus += (s, e) => StoreDimensions();
            _height.LostFocus += (s, e) => StoreDimensions();
        }

        public bool ShowDimensions
        {
            get => _dimensions.Visibility == Visibility.Visible;
            set => _dimensions.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// With no Data, or no asset stored under PropertyName, this gives a fresh empty asset
        /// instead of null.
        /// </summary>
        private AssetData Current => Data?.GetAsset(PropertyName, null) ?? new AssetData("", "");

        public override void UpdateView()
        {
            var asset = Current;
            _file.Text = asset.Filename ?? "";
            _description.Text = asset.Description ?? "";
            _width.Text = asset.MediaOptions.Width.ToString();
            _height.Text = asset.MediaOptions.Height.ToString();
        }

        private void Browse()
        {
            var dialog = new Microsoft.Win32.OpenFileDialog { Filter = _filter };
            if (dialog.ShowDialog() != true) return;
            // Only the name is kept, without its folder, so C:\media\intro.png is stored as
            // intro.png.
            _file.Text = System.IO.Path.GetFileName(dialog.FileName);
            Store(a => a.Filename = _file.Text, DataChangeTypes.AssetChangeFilename);
        }

        private void StoreDimensions()
        {
            // If either box does not parse as an int, UpdateView puts back all boxes from the
            // stored asset. For example, a width of "12a" is discarded and nothing is stored.
            if (!int.TryParse(_width.Text, out int width) || !int.TryParse(_height.Text, out int height)) { UpdateView(); return; }
            Store(a => { a.MediaOptions.Width = width; a.MediaOptions.Height = height; }, DataChangeTypes.AssetWidthHeightChange);
        }

        private void Store(System.Action<AssetData> change, DataChangeTypes changeType)
        {
            // With no Data nothing is stored, and the typed text stays in the box.
            if (Data == null) return;
            var old = Current;
            // The edit is applied to the clone, and old is what gets compared and reported as the
            // previous value.
            var asset = (AssetData)old.Clone();
            change(asset);
            // Leaving the description box without typing ends here, so no DataChanged is raised.
            if (asset.Filename == old.Filename && asset.Description == old.Description
                && asset.MediaOptions.Width == old.MediaOptions.Width && asset.MediaOptions.Height == old.MediaOptions.Height)
                return;
            Data.SetAsset(PropertyName, asset);
            // The new value is reported as a further clone of the stored asset.
            RaiseDataChanged(asset.Clone(), old, changeType);
        }
    }

    public class GraphicPicker : AssetPicker
    {
        public GraphicPicker(string propertyName, string caption) : base(propertyName, caption, "graphic", "Images|*.png;*.jpg;*.jpeg;*.gif;*.bmp;*.svg|All files|*.*") { }
    }

    public class AudioPicker : AssetPicker
    {
        public AudioPicker(string propertyName, string caption) : base(propertyName, caption, "audio", "Audio|*.mp3;*.wav;*.m4a;*.ogg|All files|*.*") { }
    }

    public class VideoPicker : AssetPicker
    {
        public VideoPicker(string propertyName, string caption) : base(propertyName, caption, "video", "Video|*.mp4;*.webm;*.mov|All files|*.*") { }
    }

    /// <summary>Any file as an asset (the layout's Asset element).</summary>
    public class FilePicker : AssetPicker
    {
        /// <summary>
        /// Any file is accepted, yet it is reported with the "graphic" content type.
        /// </summary>
        public FilePicker(string propertyName, string caption) : base(propertyName, caption, "graphic", "All files|*.*") { }
    }
}
