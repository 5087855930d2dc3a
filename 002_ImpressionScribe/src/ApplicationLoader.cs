/*
 * Loads the most recently used project on a background worker at startup and reports the outcome
 * through the ApplicationLoaded delegate. The constructor attaches the optional handler, shares
 * the reference manager with DatabaseInitializer, then either starts the worker or reports
 * Canceled at once. The worker stores a status object in its result. The completion handler copies
 * a successful database and its project properties into StateData before raising the event, and
 * turns any exception into a Failed status that it also reports.
 */
using Impression.DB;
using Impression.DB.Tools;
using Impression.Persistence;
using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Windows.Controls;
using Impression.Components;

namespace ImpressionScribe {
  internal class ApplicationLoader {
    public ApplicationLoadedEventHandler ApplicationLoaded;
    private ReferenceManager _referenceManager;
    public ApplicationLoader(ReferenceManager referenceManager, ApplicationLoadedEventHandler handler = null) {
      // The empty-project path raises the event inside the constructor, so only this handler can
      // receive it; subscribers added after construction miss it.
      if (handler != null)
        ApplicationLoaded += handler;

      _referenceManager = referenceManager;
      DatabaseInitializer.referenceManager = _referenceManager;
      //Load up the most recently used project
      if (!_referenceManager.IsEmpty) {
        LoadingInfo.Tasks.Add("Loading most recently used project.");
        using (var initialDatabaseLoader = new BackgroundWorker()) {
          initialDatabaseLoader.DoWork += OnInitialDatabaseLoaderWorkerDoWork;
          initialDatabaseLoader.RunWorkerCompleted += OnInitialDatabaseLoaderWorkerComplete;
          initialDatabaseLoader.RunWorkerAsync();
        }
      }
      else {
        ApplicationLoaded?.Invoke(this, new DatabaseLoadStatusEventArgs(DatabaseLoadResults.Canceled, "Nothing to load.", null));
      }
    }

    private void OnInitialDatabaseLoaderWorkerDoWork(object sender, DoWorkEventArgs e) {
      var targetDb = _referenceManager.GetMostRecentlyUsedDatabase();
      if (targetDb == null) {
        // The constructor added a task before starting the worker, so Last() has at least one
        // entry. When the lookup left this message as the last task, it is copied into the status
        // so the Failed result carries it.
        if (LoadingInfo.Tasks.Last() == "Connector database not found.") {
          DatabaseInitializer.SetStatusMessage("Connector database not found.");
        }
        e.Result = new DatabaseLoadStatusEventArgs(DatabaseLoadResults.Failed, DatabaseInitializer.StatusMessage, null);
      }
      else {
        var result = DatabaseInitializer.LoadDatabase(targetDb);
        // An Invalid load whose message mentions a missing file is reported as Missing instead,
        // for example when the project file was deleted.
        if (result == DatabaseLoadResults.Invalid && DatabaseInitializer.StatusMessage.Contains("Could not find file"))
          result = DatabaseLoadResults.Missing;
        e.Result = new DatabaseLoadStatusEventArgs(result, DatabaseInitializer.StatusMessage, targetDb);
      }
    }

    private void OnInitialDatabaseLoaderWorkerComplete(object sender, RunWorkerCompletedEventArgs e) {
      try
      {
        if (e.Cancelled)
          return;

        // Rethrows the worker's exception with its original stack so the catch below reports it.
        if (e.Error != null)
          ExceptionDispatchInfo.Capture(e.Error).Throw();

        if (e.Result is DatabaseLoadStatusEventArgs database)
        {
            if (database.Result == DatabaseLoadResults.Success) { 
              // A success without loaded settings throws before StateData is touched, so StateData
              // never holds a database without its project properties.
              var projectProperties = database.ProjectProperties ?? throw new InvalidOperationException("The project settings were not loaded.");
              StateData.Database = database.Database;
              StateData.ProjectProps = projectProperties;
            }
            ApplicationLoaded?.Invoke(this, database);
          }
          else
            ApplicationLoaded?.Invoke(this, new DatabaseLoadStatusEventArgs(DatabaseLoadResults.Canceled, "Unknown Error", null));
      }
      catch (Exception ex)
      {
        ApplicationLoaded?.Invoke(this, new DatabaseLoadStatusEventArgs(DatabaseLoadResults.Failed, ex.GetBaseException().Message, null));
        DatabaseFailure.Report("load the project", ex);
      }
    }
  }

  public class DatabaseLoadStatusEventArgs : EventArgs {
    public DatabaseLoadResults Result { get; protected set; }
    public string StatusMessage { get; protected set; }
    public ContentDatabase Database { get; protected set; }
    public PersistedPropertiesCollection ProjectProperties { get; private set; }

    public DatabaseLoadStatusEventArgs(DatabaseLoadResults result, string statusMessage, ContentDatabase database) {
      Result = result;
      StatusMessage = statusMessage;
      Database = database;
      // Properties are attached only when the result is Success and this is the same instance
      // DatabaseInitializer loaded; otherwise they stay null.
      if (result == DatabaseLoadResults.Success && ReferenceEquals(database, DatabaseInitializer.contentDatabase))
        ProjectProperties = DatabaseInitializer.LoadedProjectProperties;
    }
  }
}
