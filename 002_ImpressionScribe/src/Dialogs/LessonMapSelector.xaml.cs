/*
 * Lets the user tick which maps of a lesson to take, while a bindable count shows the storyboards
 * under the ticked maps. The constructor enables checkboxes in the map editor and subscribes to
 * its count event. It then either loads the whole lesson with every map ticked, or loads a clone
 * of it and reapplies a given selection. Select stores the editor's checked maps in SelectedMaps
 * and closes; closing any other way leaves SelectedMaps null.
 */
using System;
using System.Windows;
using System.ComponentModel;

using ImpressionScribe;
using Impression.Editors.MapEditors;
using Impression.Persistence;

namespace ImpressionScribe.Dialogs
{
	public partial class LessonMapSelector : Window, INotifyPropertyChanged
	{
		protected Lesson lesson = null;
		protected int _selectedStoryboardCount = 0;

		public LessonMapSelector(Window myOwner, Lesson importLesson, LessonMapCollection selectedMaps)
		{
			// Init
			InitializeComponent();
			DataContext = this;

			// Position
			Owner = myOwner;
			WindowStartupLocation = WindowStartupLocation.CenterOwner;

			// Set Lesson
			lesson = importLesson;

			// Enable Checkboxes
			LessonMapEditor.Checkboxes = true;
			// Subscribing before SetLesson lets count changes raised while maps load and get
			// checked reach SelectedStoryboardCount.
			LessonMapEditor.CheckedMapCountChanged += OnCheckedMapCountChanged;

			if (selectedMaps != null)
				SetLesson(selectedMaps);
			else
				SetLesson();
		}

		// Properties
		public LessonMapCollection SelectedMaps { get; protected set; } = null;
		public int SelectedStoryboardCount
		{
			get
			{
				return _selectedStoryboardCount;
			}
			set
			{
				_selectedStoryboardCount = value;
				NotifyPropertyChanged("SelectedStoryboardCount");
			}
		}

		// INotifyPropertyChanged
		public event PropertyChangedEventHandler PropertyChanged;

		#region Protected Methods
		protected void NotifyPropertyChanged(String info)
		{
			if (PropertyChanged != null)
			{
				PropertyChanged(this, new PropertyChangedEventArgs(info));
			}
		}

		#endregion

		#region Event Handlers
		private void OnCheckedMapCountChanged(object sender, CheckedLessonMapCountChangedEventArgs e)
		{
			SelectedStoryboardCount = e.StoryboardCount;
		}

		private void OnSelectClick(object sender, RoutedEventArgs e)
		{
			SelectedMaps = LessonMapEditor.GetCheckedMaps(false);
			Close();
		}

		#endregion

		#region Private Methods
		private void SetLesson()
		{
			// With no lesson, an empty map set is loaded and the editor disabled, so nothing can
			// be ticked.
			if (lesson == null)
			{
				LessonMapEditor.LoadMaps(new LessonMapCollection(), new StoryboardCollection());
				LessonMapEditor.Enabled = false;
				return;
			}

			LessonMapEditor.Enabled = true;
			LessonMapEditor.LoadMaps(lesson.Maps, lesson.Storyboards);
			LessonMapEditor.CheckAll();
		}

		private void SetLesson(LessonMapCollection selectedMaps)
		{
			// Unlike the overload without arguments, a null lesson here leaves the editor as it
			// was, neither loaded nor disabled.
			if (lesson == null)
				return;

			// Get copy of lesson
			Lesson saveLesson = (Lesson)lesson.Clone();

			//Load all maps
			LessonMapEditor.Enabled = true;
			LessonMapEditor.LoadMaps(saveLesson.Maps, saveLesson.Storyboards);
			
			LessonMapEditor.ApplyCheckstate(selectedMaps);
		}
		#endregion
	}
}
