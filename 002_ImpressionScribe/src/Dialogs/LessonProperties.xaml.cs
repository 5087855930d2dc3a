/*
 * Shows a lesson's properties in a panel generated from a layout template kept in the project
 * properties. It re-raises edits, focus changes and undo or redo commands to its subscribers.
 * Given no lesson, the window is disabled and no layout is built. LayoutGenerator wires each
 * generated control to OnLayoutControlDataChanged and OnFocusChanged; the data handler rewraps
 * each change as a LessonProperty change with this dialog as its source.
 */
using System;
using System.Xml.Linq;
using System.Data;
using System.Windows;

using Xceed.Wpf.Toolkit;

using RichTextBoxToolBar;
using Impression.Components;
using Impression.Persistence;
using Impression.Editors.DataEditors;


namespace ImpressionScribe.Dialogs
{
	/// <summary>
	/// Interaction logic for LessonProperties.xaml
	/// </summary>
	public partial class LessonProperties : Window
	{
		private Lesson _lesson;

		public LessonProperties(Lesson lesson)
		{
			InitializeComponent();

			this.DataContext = this;

			WindowStartupLocation = WindowStartupLocation.CenterOwner;
			Owner = Application.Current.MainWindow;
			
			if (lesson == null)
			{
				this.IsEnabled = false;
				return;
			}

			_lesson = lesson;

			SetLayout(_lesson.Properties);
		}


		public event DataChangedEventHandler DataChanged;
		public event PropertyFocusChangedEventHandler PropertyFocusChanged;


		#region "Private Methods"
		public void SetLayout(PersistedPropertiesCollection lessonProps)
		{
			try
			{
				// Walks lesson, then template, then layout in the project properties, with a
				// default at each step, so a project without a template gets an empty Layout
				// element. A stored layout that is not well-formed XML makes Parse throw into the
				// warning below.
				XElement xmlLayout = XElement.Parse(ProjectProperties.GetCollection().GetPPC("lesson", new PersistedPropertiesCollection("properties")).GetPPC("template", new PersistedPropertiesCollection("template")).GetString("layout", "<Layout category=\"layout\">\n</Layout>"));
				
				LayoutGenerator layoutGenerator = new LayoutGenerator(_layoutPanel);
				layoutGenerator.SetLayout(xmlLayout, lessonProps , new DataChangedEventHandler(OnLayoutControlDataChanged), new PropertyFocusChangedEventHandler(OnFocusChanged));
			}
			catch (Exception ex)
			{
					Xceed.Wpf.Toolkit.MessageBox.Show(string.Format("Could not load template layout.\n\nError: {0}", ex.Message), "Document Error", MessageBoxButton.OK, MessageBoxImage.Warning);
				
			}
		}

		public void Refresh()
		{
			// Rebuilds from the lesson given to the constructor, so it needs a dialog created with
			// a non-null lesson.
			SetLayout(_lesson.Properties);
		}
		#endregion

		#region "Event Handlers"
		private void OnUndoCommandExecuted(object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
		{
			UndoExecuted?.Invoke(sender, e);
		}

		private void OnRedoCommandExecuted(object sender, System.Windows.Input.ExecutedRoutedEventArgs e)
		{
			RedoExecuted?.Invoke(sender, e);
		}
		private void OnLayoutControlDataChanged(object sender, DataChangedEventArgs e)
		{
			// RaiseEvent
			DataChangedEventArgs evnt = new DataChangedEventArgs(e.PropertyName, e.NewData, e.OldData, DataChangeTypes.LessonProperty, this);
			DataChanged?.Invoke(this, evnt);

		}

		public event System.Windows.Input.ExecutedRoutedEventHandler UndoExecuted;
		public event System.Windows.Input.ExecutedRoutedEventHandler RedoExecuted;
		private void OnFocusChanged(object sender, PropertyFocusChangedEventArgs e)
		{
			// Raise Event
			PropertyFocusChanged?.Invoke(sender, e);
		}
		#endregion

	}
}
