/*
 * Hosts a multi-page project conversion in a frame, starting at the first page when given project
 * properties or at the second page when given a content database. Each starting page receives this
 * window and its queue of converted storyboards, alongside the public Problems list and Success
 * and Failed flags. A page ends the wizard by navigating to the END_WIZARD string. That navigation
 * is cancelled, and its extra data becomes the dialog result before the window closes.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Navigation;

using Impression.DB;
using Impression.Persistence;

using ImpressionScribe.Dialogs.Pages;

namespace ImpressionScribe.Dialogs
{
	public class ConvertedStoryboardInfo
	{
		public string Name { get; set; }
		public string Layout { get; set; }
		public ConvertedStoryboardInfo(string name, string layout)
		{
			Name = name;
			Layout = layout;
		}
	}
	/// <summary>
	/// Interaction logic for ProjectConversionWizard.xaml
	/// </summary>
	public partial class ProjectConversionWizard : Window
	{
		public PersistedPropertiesCollection _projectProps;

		public bool Success;

		public bool Failed;

		/// <summary>
		/// A thread-safe queue handed to whichever page starts the wizard.
		/// </summary>
		public ConcurrentQueue<ConvertedStoryboardInfo> ConvertedStoryboards = new ConcurrentQueue<ConvertedStoryboardInfo>();

		public List<string> Problems = new List<string>();

		public static readonly string EndWizardSignal = "END_WIZARD";
		public ProjectConversionWizard(PersistedPropertiesCollection projectProps)
		{
			InitializeComponent();
			WindowStartupLocation = WindowStartupLocation.CenterOwner;
			// set the owner window
			Owner = Application.Current.MainWindow;

			MainFrame.NavigationService.Navigating += NavigationService_Navigating;
			MainFrame.NavigationService.Navigate(new ProjectConversionWizard_1(projectProps, ConvertedStoryboards, this));
		}

		public ProjectConversionWizard(ContentDatabase db)
		{
			InitializeComponent();
			WindowStartupLocation = WindowStartupLocation.CenterOwner;
			// set the owner window
			Owner = Application.Current.MainWindow;

			MainFrame.NavigationService.Navigating += NavigationService_Navigating;
			MainFrame.NavigationService.Navigate(new ProjectConversionWizard_2(db, ConvertedStoryboards, this));
		}

		void NavigationService_Navigating(object sender, NavigatingCancelEventArgs e)
		{
			if (EndWizardSignal.Equals(e.Content))
			{
				e.Cancel = true;
				try
				{
					// Extra data that is not a bool leaves the result null.
					DialogResult = e.ExtraData as bool?;
				}
				catch (System.Exception ex)
				{
					MessageBox.Show(ex.Message, " Error");
				}

				Close();
			}
		}

		// Builds the "the conversion did not finish" message, which lists the first
		// ten problems and ends with the restore advice the caller passes.
		public string FailureMessage(string restoreAdvice)
		{
			StringBuilder message = new StringBuilder("The conversion did not finish, so the database is only partly converted. Scribe will not open the project.\n\n");
			// With 13 problems, the first 10 are listed followed by "...and 3 more."
			foreach (string problem in Problems.Take(10))
				message.AppendLine(problem);
			if (Problems.Count > 10)
				message.AppendLine(string.Format("...and {0} more.", Problems.Count - 10));
			message.AppendLine().Append(restoreAdvice);
			return message.ToString();
		}

		private void OnWindowClosing(object sender, CancelEventArgs e)
		{
			try
			{
				// Reports Success as the dialog result whenever the window closes; if that
				// assignment throws, its message is shown instead.
				DialogResult = Success;
			}
			catch (System.Exception ex)
			{
				MessageBox.Show(ex.Message, " Error");
			}
		}
	}
}
