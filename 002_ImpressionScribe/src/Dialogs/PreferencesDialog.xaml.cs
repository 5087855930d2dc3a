/*
 * Edits user preferences on a working copy cloned from the application settings. Toggles and the
 * autosave slider change nothing stored until Apply or OK copies the working set back, saves it
 * and raises PreferencesChanged. Reset instead writes defaults to the stored settings immediately.
 * Custom dictionary words bypass the working copy: each add or remove goes straight to the
 * dictionary service, and the observable list mirrors it for display.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;

using Impression.Persistence;

using ImpressionScribe.Behaviors;
using ImpressionScribe.Properties;

namespace ImpressionScribe.Dialogs
{
	public partial class PreferencesDialog : Window, INotifyPropertyChanged
	{
		public event EventHandler PreferencesChanged;

		/// <summary>
		/// Display mirror of the custom dictionary, filled from the service at construction and
		/// kept in step by the add and remove handlers.
		/// </summary>
		public ObservableCollection<string> CustomDictionaryWords { get; } = new ObservableCollection<string>();
		private string _selectedCustomWord;
		private PreferenceSettings _preferenceSettings = new PreferenceSettings();

		public PreferencesDialog()
		{
			WindowStartupLocation = WindowStartupLocation.CenterOwner;
			// set the owner window
			Owner = Application.Current.MainWindow;

			InitializeComponent();
			DataContext = this;
			// A clone, so edits through the bound properties stay local until Save copies them
			// back.
			_preferenceSettings = (PreferenceSettings)Settings.Default.Preferences.Clone();
			LoadCustomDictionaryWords();
		}


		private string _autoSaveMessage = string.Empty;
		/// <summary>
		/// Maps the autosave slider position, and the stored frequency as an int, to the label
		/// shown beside the slider.
		/// </summary>
		private Dictionary<int, string> _autosaveMessages = new Dictionary<int, string>(){
			{0, "Never"},
			{1, "When closing or exiting"},
			{2, "When changing storyboards"}
		};

		public string SelectedCustomWord
		{
			get { return _selectedCustomWord; }
			set
			{
				_selectedCustomWord = value;
				NotifyPropertyChanged("SelectedCustomWord");
			}
		}

		public bool ShouldPromptWhenDelete
		{
			get { return _preferenceSettings.PromptWhenDelete; }
			set
			{
				_preferenceSettings.PromptWhenDelete = value;
				NotifyPropertyChanged("ShouldPromptWhenDelete");
			}
		}

		public bool ShouldWarnUnusedStoryboards
		{
			get { return _preferenceSettings.WarnUnusedStoryboards; }
			set
			{
				_preferenceSettings.WarnUnusedStoryboards = value;
				NotifyPropertyChanged("ShouldWarnUnusedStoryboards");
			}
		}

		public bool ShouldEncodeInLessonDumps
		{
			get { return _preferenceSettings.EncodeInLessonDumps; }
			set
			{
				_preferenceSettings.EncodeInLessonDumps = value;
				NotifyPropertyChanged("ShouldEncodeInLessonDumps");
			}
		}

		public int AutoSaveFrequency
		{
			get { return (int)_preferenceSettings.AutosaveFrequency; }
		}

		/// <summary>
		/// The getter derives its text from the stored frequency, so a value outside the table
		/// shows as empty; the setter mainly raises the change notification that makes bindings
		/// read the getter again.
		/// </summary>
		public string AutoSaveMessage
		{
			get
			{
				string res;
				if (!_autosaveMessages.TryGetValue(AutoSaveFrequency, out res))
					return "";
				return res;
			}
			set
			{
				_autoSaveMessage = value;
				NotifyPropertyChanged("AutoSaveMessage");
			}
		}

		#region INotifyPropertyChanged
		public event PropertyChangedEventHandler PropertyChanged;
		protected void NotifyPropertyChanged(string info)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
		}
		#endregion

		private void OnAddCustomWordClick(object sender, RoutedEventArgs e)
		{
			var word = NewCustomWordTextBox.Text;
			if (string.IsNullOrWhiteSpace(word))
				return;

			// Trimmed before storing; the list skips words already present in any letter case,
			// while the service is called regardless.
			word = word.Trim();
			CustomDictionaryService.AddWord(word);
			if (!CustomDictionaryWords.Any(w => string.Equals(w, word, StringComparison.OrdinalIgnoreCase)))
				CustomDictionaryWords.Add(word);
			NewCustomWordTextBox.Clear();
		}

		private void OnRemoveCustomWordClick(object sender, RoutedEventArgs e)
		{
			var word = SelectedCustomWord;
			if (string.IsNullOrWhiteSpace(word))
				return;

			CustomDictionaryService.RemoveWord(word);
			// Removal from the list also ignores case, so "Color" removes a displayed "color".
			var match = CustomDictionaryWords.FirstOrDefault(w => string.Equals(w, word, StringComparison.OrdinalIgnoreCase));
			if (match != null)
				CustomDictionaryWords.Remove(match);
		}

		private void OnOkClick(object sender, RoutedEventArgs e)
		{
			Save();
			Close();
		}

		private void OnApplyClick(object sender, RoutedEventArgs e)
		{
			Save();
		}

		private void OnResetClicked(object sender, RoutedEventArgs e)
		{
			// Defaults: deletion prompt and unused-storyboard warning on, dump encoding off,
			// autosave when closing or exiting.
			_preferenceSettings = new PreferenceSettings()
			{
				CustomDictionaryPath = "",
				PromptWhenDelete = true,
				WarnUnusedStoryboards = true,
				EncodeInLessonDumps = false,
				AutosaveFrequency = AutoSaveOptions.lessonClosed
			};
			// Stored and saved at once without raising PreferencesChanged; the notifications then
			// refresh the bound controls from the new working copy.
			Settings.Default.Preferences = (PreferenceSettings)_preferenceSettings.Clone();
			Settings.Default.Save();
			NotifyPropertyChanged("CustomDictionaryPath");
			NotifyPropertyChanged("ShouldPromptWhenDelete");
			NotifyPropertyChanged("ShouldWarnUnusedStoryboards");
			NotifyPropertyChanged("ShouldEncodeInLessonDumps");
			NotifyPropertyChanged("AutoSaveFrequency");
			NotifyPropertyChanged("AutoSaveMessage");
		}

		private void OnAutosaveSliderValueChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
		{
			UpdateAutosavePreference();
		}

		private void LoadCustomDictionaryWords()
		{
			CustomDictionaryService.EnsureExists();
			CustomDictionaryWords.Clear();
			foreach (var word in CustomDictionaryService.GetWords())
				CustomDictionaryWords.Add(word);
		}

		private void UpdateAutosavePreference()
		{
			// Positions 0, 1 and 2 map to never, lesson closed and storyboard changed; any other
			// value leaves the frequency unchanged.
			switch (AutosaveSlider.Value)
			{
				case 0:
					_preferenceSettings.AutosaveFrequency = AutoSaveOptions.never;
					break;
				case 1:
					_preferenceSettings.AutosaveFrequency = AutoSaveOptions.lessonClosed;
					break;
				case 2:
					_preferenceSettings.AutosaveFrequency = AutoSaveOptions.storyboardChanged;
					break;
			}
			string res;
			if (!_autosaveMessages.TryGetValue((int)AutosaveSlider.Value, out res))
				this.AutoSaveMessage = "";
			else
				this.AutoSaveMessage = res;
		}

		private void Save()
		{
			// The clone keeps the stored settings separate from the working copy, which stays in
			// use if the dialog remains open after Apply.
			Settings.Default.Preferences = (PreferenceSettings)_preferenceSettings.Clone();
			Settings.Default.Save();
			PreferencesChanged?.Invoke(this, new EventArgs());
		}

		private void PromptWhenDelete_Checked(object sender, RoutedEventArgs e)
		{

		}
	}
}
