using System;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;

namespace ImpressionScribe.UserControls
{
	/// <summary>
	/// Style (CSS) editor of a storyboard template, the Styles tab of the template editor.
	/// </summary>
	public partial class StyleEditor : UserControl, INotifyPropertyChanged
	{
		private bool _hasChanges;

		/// <summary>
		/// event to fire down the chain when we want to save this
		/// </summary>
		public event EditorSaveRequestEventHandler EditorSaveRequest;

		/// <summary>
		/// The styles are loaded before TextChanged is hooked up, so the initial text does not set
		/// HasChanges.
		/// </summary>
		/// <param name="styles">styles to initialize the editor with</param>
		public StyleEditor(string styles)
		{
			InitializeComponent();
			this.DataContext = this;
			StyleTextEditor.Document.Replace(0, StyleTextEditor.Document.TextLength, styles ?? "");
			StyleTextEditor.TextChanged += OnDocumentChanged;
		}

		/// <summary>
		/// did the styles change; the Save button is enabled while they did
		/// </summary>
		public bool HasChanges
		{
			get { return _hasChanges; }
			set { _hasChanges = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(HasChanges))); }
		}

		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// get the styles from the editor
		/// </summary>
		public StyleContent GetContent() => new StyleContent(StyleTextEditor.Document.Text);

		private void OnDocumentChanged(object sender, EventArgs e)
		{
			HasChanges = true;
		}

		/// <summary>
		/// Handler for the save button: the subscribers write the styles into the template.
		/// </summary>
		private void OnDocumentSave(object sender, RoutedEventArgs e)
		{
			EditorSaveRequest?.Invoke(this, new EditorSaveRequestEventArgs(GetContent()));
			HasChanges = false;
		}
	}
}
