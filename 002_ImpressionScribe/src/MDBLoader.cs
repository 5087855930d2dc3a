/*
 * Opens an Impression content database and, when its project properties still hold an
 * "sbTypeSpecific" collection, offers to convert the legacy project before loading it. Conversion
 * backs up the file, runs the conversion wizard, then stores each converted storyboard layout both
 * as a layout and as a project template. Loading runs on a BackgroundWorker: the work handler
 * calls DatabaseInitializer.LoadDatabase, and the completion handler stores the database in
 * StateData on success and raises MDBLoaded. Paths that cancel or abandon the conversion set db to
 * null and return before any worker starts, so MDBLoaded is not raised for them.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.ExceptionServices;
using Impression.Components;
using Impression.DB;
using Impression.Persistence;

namespace ImpressionScribe
{
  internal class MDBLoader
  {
    /// <summary>
    /// Raised from the completion handler with the load result; the constructor already starts the
    /// load, so handlers must be attached before the worker completes.
    /// </summary>
    public MDBLoadedEventHandler MDBLoaded;
    /// <summary>
    /// Null after a canceled or failed conversion, which the work handler reports as a failed load.
    /// </summary>
    public MDBContentDatabase db;
    /// <summary>
    /// Optional; when absent, null is passed for both the abandoned database and the abandoned
    /// lesson.
    /// </summary>
    private readonly ProjectSwitchPreparation _preparation;

    public string _filePath = string.Empty;

    /// <summary>
    /// Ends either with db null and no load, or falls through to the background load at the end,
    /// which runs with no legacy data, after a successful conversion, or after an error raised
    /// before conversion began.
    /// </summary>
    public MDBLoader(string databasePath, ProjectSwitchPreparation preparation = null)
    {
      _preparation = preparation;
      // Becomes true once the user chose to convert; from then on an exception means the file may
      // be half converted, so the catch block refuses to open it.
      bool createdContentDatabase = false;
      string backupInfo = string.Empty;
      try
      {
        db = new MDBContentDatabase(databasePath);
        PersistedPropertiesCollection projectProperties = db.Course.GetProjectProperties();
        // Only projects whose properties contain this collection are treated as legacy; any other
        // project skips the switch and goes straight to the background load.
        PersistedPropertiesCollection persistedProps = projectProperties.GetPPC("sbTypeSpecific");
        if( persistedProps != null )
        {
          PersistedPropertiesCollection generalProps = projectProperties.GetPPC("General", new PersistedPropertiesCollection("properties"));

          Detokenizer detokenizer = new Detokenizer(db);
          var conversionChoicedlg = new ImpressionScribe.Dialogs.LegacyConversionDialog(App.Current.MainWindow, System.IO.Path.GetFileNameWithoutExtension(databasePath) + "_legacy.mdb");
          conversionChoicedlg.ShowDialog();
          switch (conversionChoicedlg.Choice)
          {
            case ImpressionScribe.Dialogs.LegacyConversionDialog.Choices.Cancel:
              db = null;
              return;
            case ImpressionScribe.Dialogs.LegacyConversionDialog.Choices.OpenWithoutConverting:
              // Loads the legacy project as it is; disposing the worker at the end of the using
              // block does not stop the work already started.
              using (var backgroundWorker = new System.ComponentModel.BackgroundWorker())
              {
                backgroundWorker.DoWork += OnInitialDatabaseLoaderWorkerDoWork;
                backgroundWorker.RunWorkerCompleted += OnInitialDatabaseLoaderWorkerComplete;
                backgroundWorker.RunWorkerAsync();
                return;
              }
            default:
              {
                // Try to make a backup of the database.  Don't
                // allow the conversion to proceed if there's
                // an error writing the backup.
                bool backedUp = false;
                // With no path there is nothing to copy, so backedUp stays false and the
                // conversion goes on without a backup.
                if (databasePath != null)
                {
                  var fileInfo = new System.IO.FileInfo(databasePath);
                  try
                  {
                    // The copy goes to the folder %MDB_PATH% resolves to, named after the source
                    // plus "_legacy.mdb", so "C:\data\course.mdb" gives "course_legacy.mdb";
                    // overwrite is true, so an older backup of that name is replaced.
                    fileInfo.CopyTo(System.IO.Path.Combine(detokenizer.DetokenizePath("%MDB_PATH%"), System.IO.Path.GetFileNameWithoutExtension(fileInfo.Name) + "_legacy.mdb"), true);
                    backedUp = true;
                  }
                  catch (Exception copyEx)
                  {
                    Console.WriteLine("Database copy error: " + copyEx);
                    // Any answer other than Yes abandons the conversion before the wizard has
                    // touched the database.
                    if (System.Windows.MessageBox.Show(string.Format("Scribe could not create a backup copy of the database.\n\nError: {0}\n\nConvert the database without a backup?", copyEx.Message), "Project Conversion", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Warning) != System.Windows.MessageBoxResult.Yes)
                    {
                      // cancel
                      db = null;
                      return;
                    }
                  }
                }
                createdContentDatabase = true;
                backupInfo = backedUp
                    ? "Restore the project from the copy " + System.IO.Path.GetFileNameWithoutExtension(databasePath) + "_legacy.mdb before trying again."
                    : "No backup copy was created.";

                var convertedStoryboards = new System.Collections.Generic.List<ImpressionScribe.Dialogs.ConvertedStoryboardInfo>();

                // The wizard changes db itself; only a DialogResult of true leads on to loading.
                ImpressionScribe.Dialogs.ProjectConversionWizard pcw = new ImpressionScribe.Dialogs.ProjectConversionWizard(db);
                pcw.ShowDialog();

                if ( pcw.DialogResult != null )
                {
                  if ( pcw.DialogResult.Value )
                  {
                    projectProperties = db.Course.GetProjectProperties();
                    convertedStoryboards = new System.Collections.Generic.List<ImpressionScribe.Dialogs.ConvertedStoryboardInfo>(pcw.ConvertedStoryboards);

                    if (!projectProperties.Contains("templates"))
                      projectProperties.SetPPC("templates", new PersistedPropertiesCollection("templates"));

                    PersistedPropertiesCollection templates = projectProperties.GetPPC("templates", new PersistedPropertiesCollection("Templates"));

                    foreach (var storyboardInfo in convertedStoryboards)
                    {
                      // Tabs and line breaks are removed first, so "<a>\n\t<b/>\n</a>" becomes
                      // "<a><b/></a>"; if XML parsing then fails, this stripped text is what gets
                      // stored.
                      string layout = System.Text.RegularExpressions.Regex.Replace(storyboardInfo.Layout, @"\t|\n|\r", "");
                      try
                      {
                        // Try to format the string nicely
                        layout = System.Xml.Linq.XElement.Parse(layout).ToString(System.Xml.Linq.SaveOptions.DisableFormatting);
                      }
                      catch (Exception parseError)
                      {
                        // Don't need the XML formatted nicely
                        System.Console.WriteLine("Could not parse layout XML.  Data will be saved with some formatting.\n\nError: " + parseError.Message);
                      }
                      // SetPPC puts a fresh collection under the storyboard name before its
                      // "Layout" string is filled with the same text given to LayoutManager.
                      LayoutManager.AddLayout(new Impression.Editors.DataEditors.LayoutDefinition(storyboardInfo.Name, layout, null));
                      templates.SetPPC(storyboardInfo.Name, new PersistedPropertiesCollection(storyboardInfo.Name));
                      PersistedPropertiesCollection template = templates.GetPPC(storyboardInfo.Name, new PersistedPropertiesCollection(storyboardInfo.Name));
                      template.SetString("Layout", layout);
                    }
                    db.Course.SaveProjectProperties(projectProperties);
                    break;
                  }
                }
                // Canceled, failed or closed abruptly
                DatabaseInitializer.referenceManager.Remove(db);
                Properties.Settings.Default.MostRecentlyUsedData = DatabaseInitializer.referenceManager.ToJsonString();
                // Failed selects the wizard's own failure message; any other non-true result is
                // reported as a cancel that may have changed the database.
                if (pcw.Failed == true)
                  System.Windows.MessageBox.Show(pcw.FailureMessage(backupInfo), "Conversion Failed", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                else System.Windows.MessageBox.Show("The conversion was canceled during processing.  The database may have been modified.  " + backupInfo, "Conversion Canceled", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);
                db = null;
                return;
              }
          }
        }
      }
      catch (Exception ex)
      {
        // An exception after conversion began ends like a failed wizard run, with no load; an
        // earlier one only shows the error and falls through to the background load, with db null
        // if its constructor threw.
        if (createdContentDatabase)
        {
          if (db != null)
          {
            DatabaseInitializer.referenceManager.Remove(db);
            Properties.Settings.Default.MostRecentlyUsedData = DatabaseInitializer.referenceManager.ToJsonString();
          }
          Xceed.Wpf.Toolkit.MessageBox.Show(string.Format("Error during Conversion.\n\nError: {0}\n\nThe database may be partly converted, so Scribe will not open the project.  {1}", ex.Message, backupInfo), "Conversion Failed", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
          db = null;
          return;
        }
        else Xceed.Wpf.Toolkit.MessageBox.Show(string.Format("Error during Conversion.\n\nError: {0}", ex.Message), "", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
      }
      using (var backgroundWorker = new BackgroundWorker())
      {
        backgroundWorker.DoWork += OnInitialDatabaseLoaderWorkerDoWork;
        backgroundWorker.RunWorkerCompleted += OnInitialDatabaseLoaderWorkerComplete;
        backgroundWorker.RunWorkerAsync();
      }
    }

    /// <summary>
    /// Runs on the worker thread and leaves a DatabaseLoadStatusEventArgs in e.Result; with db null
    /// it reports Failed with the current status message, restated when the last loading task was a
    /// missing connector database.
    /// </summary>
    private void OnInitialDatabaseLoaderWorkerDoWork(object sender, DoWorkEventArgs e)
    {
      if (db == null)
      {
        if (LoadingInfo.Tasks.Last() == "Connector database not found.")
          DatabaseInitializer.SetStatusMessage("Connector database not found.");
        e.Result = (new DatabaseLoadStatusEventArgs(DatabaseLoadResults.Failed, DatabaseInitializer.StatusMessage, null));
        return;
      }

      DatabaseLoadResults res = DatabaseInitializer.LoadDatabase(db, _preparation?.AbandonedDatabase, _preparation?.AbandonedLesson);
      // An invalid result whose message mentions a missing file becomes Missing, so subscribers
      // can tell a missing file from a bad one.
      if (res == DatabaseLoadResults.Invalid && DatabaseInitializer.StatusMessage.Contains("Could not find file"))
        res = DatabaseLoadResults.Missing;
      e.Result = (new DatabaseLoadStatusEventArgs(res, DatabaseInitializer.StatusMessage, db));
    }

    /// <summary>
    /// Every outcome except cancellation raises MDBLoaded; StateData is changed only on Success.
    /// </summary>
    private void OnInitialDatabaseLoaderWorkerComplete(object sender, RunWorkerCompletedEventArgs e)
    {
      try
      {
        if (e.Cancelled)
        {
          return;
        }
        if (e.Error != null)
        {
          // Rethrowing through ExceptionDispatchInfo keeps the worker's stack trace, and the catch
          // below turns the exception into a Failed result.
          ExceptionDispatchInfo.Capture(e.Error).Throw();
        }
        if (e.Result is DatabaseLoadStatusEventArgs loadStatus)
        {
          if (loadStatus.Result == DatabaseLoadResults.Success)
          {
            PersistedPropertiesCollection projectProps = loadStatus.ProjectProperties;
            // Without properties from the loader, they are read from the loaded course.
            if (projectProps == null)
              projectProps = loadStatus.Database.Course.GetProjectProperties();

            StateData.Database = loadStatus.Database;
            StateData.ProjectProps = projectProps;
          }
          MDBLoaded?.Invoke(this, loadStatus);
        }
        else
        {
          // Unknown Error
          MDBLoaded?.Invoke(this, new DatabaseLoadStatusEventArgs(DatabaseLoadResults.Canceled, "Unknown Error", null));
        }
      }
      catch (Exception exception)
      {
        // Raise MDBLoaded with failure message.
        var x = new DatabaseLoadStatusEventArgs(DatabaseLoadResults.Failed, exception.GetBaseException().Message, null);
        // GetBaseException gives the innermost message, which subscribers receive; the report
        // below is made with user notification turned off.
        MDBLoaded?.Invoke(this, x);
        DatabaseFailure.Report("load the project", exception, notifyUser: false);
      }
    }
  }
}
