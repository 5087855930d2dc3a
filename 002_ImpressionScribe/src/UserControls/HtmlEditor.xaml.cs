using ICSharpCode.AvalonEdit;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ImpressionScribe.UserControls
{
	/// <summary>
	/// Html editor user control
	/// </summary>
	public partial class HtmlEditor : UserControl , INotifyPropertyChanged
	{
		private bool _hasChanges;

		/// <summary>
		/// event to fire down the chain when we want to save this
		/// </summary>
		public event EditorSaveRequestEventHandler EditorSaveRequest;
		/// <summary>
		/// default constructor
		/// </summary>
		public HtmlEditor()	{
			InitializeComponent();
			this.DataContext = this;
			// Any text edit, including a later SetHtml call, sets HasChanges and enables the Save
			// button.
			HtmlTextEditor.TextChanged += OnDocumentChanged;
		}

		/// <summary>
		/// constructor that takes a string
		/// </summary>
		/// <param name="html">html to initialize the editor with</param>
		public HtmlEditor(string html)	{
			InitializeComponent();
			this.DataContext = this;
			// The content is loaded before TextChanged is hooked up, so the initial text does not
			// set HasChanges.
			SetHtml(html);
			HtmlTextEditor.TextChanged += OnDocumentChanged;
		}

		/// <summary>
		/// did the HTML change
		/// </summary>
		public bool HasChanges
		{
			get
			{
				return _hasChanges;
			}
			set
			{
				_hasChanges = value;
				NotifyPropertyChanged("HasChanges");
			}
		}

		/// <summary>
		/// get the HTML content from the editor
		/// </summary>
		/// <returns></returns>
		public HtmlContent GetContent()
		{
			return new HtmlContent(HtmlTextEditor.Document.Text);
		}

		/// <summary>
		/// implementation of the inotify interface
		/// </summary>
		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// method to notify the mvvm of a change
		/// </summary>
		/// <param name="info">info to relay to the bound datacontext</param>
		protected void NotifyPropertyChanged(String info)
		{
			if (PropertyChanged != null)
			{
				PropertyChanged(this, new PropertyChangedEventArgs(info));
			}
		}

		/// <summary>
		/// Set the editor Html
		/// </summary>
		/// <param name="html">html to initialize the editor with</param>
		public void SetHtml(string html)
		{
			// Replaces the whole document, so it counts as an edit once the handler is attached.
			HtmlTextEditor.Document.Replace(0, HtmlTextEditor.Document.TextLength, html);
		}

		/// <summary>
		/// fires when something changed
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void OnDocumentChanged(object sender, EventArgs e)
		{
			HasChanges = true;
		}

		/// <summary>
		/// Handler for the save button
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void OnDocumentSave(object sender, RoutedEventArgs e)
		{
			HtmlContent html = new HtmlContent(HtmlTextEditor.Document.Text);

			//pass the request on to the subscribers
			if (EditorSaveRequest != null)
			{
				EditorSaveRequest(this, new EditorSaveRequestEventArgs(html));
			}

			// HasChanges is cleared after subscribers run, even when there are none, and the Save
			// button is disabled again.
			HasChanges = false;
		}
	}

}
