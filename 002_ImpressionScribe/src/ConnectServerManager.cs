/*
 * Connects the editor's in-memory state (StateData) to one ConnectServer that external client
 * applications talk to. The constructor starts the server, then subscribes both to the server's
 * client requests (select a storyboard, fetch or push lesson/storyboard XML, render a canvas
 * image) and to StateData change events. The public methods push local changes out to the server.
 * Client edits are run on the UI thread, applied to StateData, reported through DataChanged with
 * before and after clones, and echoed back to clients. OnClientSelectStoryboard sets a flag that
 * OnStoryboardChanged reads, so a storyboard switch a client asked for is not sent back to the
 * server.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;
using Impression.Components;
using Impression.Editors.DataEditors;
using Impression.Connect;
using Persistence = Impression.Persistence;
namespace ImpressionScribe
{
  /// <summary>
  /// Owns the primary ConnectServer and translates between its callbacks and StateData for the
  /// lifetime of the application window.
  /// </summary>
  public class ConnectServerManager
  {
    #region Private Properties
    /// <summary>
    /// Primary server. It is null if construction failed or after CloseAll, and the methods that
    /// test it return early in that case.
    /// </summary>
    private ConnectServer _connectServerInstance = null;
    /// <summary>
    /// Sentinel storyboard id that PreviewStoryboardID reports when several storyboards are
    /// selected and none is current.
    /// </summary>
    public const string MultipleSelectionPreviewID = "__SCRIBE_MULTIPLE_SELECTION__";

    /// <summary>
    /// Written by SetMultipleStoryboardSelection. PreviewStoryboardID only reads it when
    /// StateData.Storyboard is null.
    /// </summary>
    private bool _multipleStoryboardSelection = false;
    /// <summary>
    /// Set just before OnClientSelectStoryboard assigns StateData.Storyboard. The next
    /// OnStoryboardChanged clears it and returns without updating the server.
    /// </summary>
    private bool _clientRequestedStoryboardChange = false; // true when a connected SybeMex App / player/editor asked Scribe to switch storyboards
    #endregion

    #region Public Properties
    /// <summary>
    /// Raised at the start of OnDatabaseChanged, before the server opens the new database or closes
    /// the old one.
    /// </summary>
    public event EventHandler DatabaseChanging;

    public string PreviewStoryboardID
    {
      get
      {
        // Takes the current storyboard's SBID first. With no current storyboard it uses the
        // sentinel if several are selected, otherwise an empty string. Example: no storyboard and
        // multiple=true gives "__SCRIBE_MULTIPLE_SELECTION__".
        return StateData.Storyboard?.SBID
               ?? (_multipleStoryboardSelection ? MultipleSelectionPreviewID : string.Empty);
      }
    }

    /// <summary>
    /// Records the selection mode and, when the result changes the preview id, tells the server.
    /// </summary>
    public void SetMultipleStoryboardSelection(bool multiple)
    {
      _multipleStoryboardSelection = multiple;

      // The server is only told while its active lesson is the lesson open here. Otherwise the
      // flag is stored and takes effect through PreviewStoryboardID on the next lesson activation.
      if (_connectServerInstance == null
          || StateData.Lesson == null
          || _connectServerInstance.ActiveLessonID != StateData.Lesson.LessonID)
      {
        return;
      }

      string newActiveSBID = PreviewStoryboardID;
      if (_connectServerInstance.ActiveSBID != newActiveSBID)
      {
        _connectServerInstance.SetActiveStoryboard(newActiveSBID);
      }
    }
    /// <summary>
    /// Raised after client-pushed XML has been applied to StateData. The args carry a clone of the
    /// new data and a clone of the prior data, so handlers never share the live objects.
    /// </summary>
    public event DataChangedEventHandler DataChanged;
    #endregion

    #region Private Properties
    private List<ConnectServer> _activeServers = new List<ConnectServer>(); // Stores a list of active ConnectServers

    /// <summary>
    /// Coalesces bursts of ProjectPropsChanged into one server update, as used in
    /// OnProjectPropsChanged.
    /// </summary>
    private DebounceDispatcher _debounceTimer = new DebounceDispatcher();
    #endregion

    #region Constructors
    public ConnectServerManager()
    {
      try
      {
        // If any of these three steps throws, the catch leaves the field null and no events are
        // wired.
        _connectServerInstance = new ConnectServer();
        _connectServerInstance.StopServer();          // Do this to ensure the server is actually stopped (may be left over from a previous session/failed launch)
        _connectServerInstance.StartServer(0);        // Always default to assigned port for first server started
      }
      catch (Exception e)
      {
        MessageBox.Show("Connect server could not initialize. \n" + e.Message, "Connect Server Error", MessageBoxButton.OK, MessageBoxImage.Error);
        _connectServerInstance = null;
        return;
      }

      // Wire client-facing events on the primary server instance
      _connectServerInstance.SelectStoryboard += OnClientSelectStoryboard;
      // These handlers answer the server. The ones that change StateData or render an image go
      // through RunOnUiThread.
      _connectServerInstance.StoryboardXMLRequest += OnStoryboardXMLRequest;
      _connectServerInstance.LessonXMLRequest += OnLessonXMLRequest;
      _connectServerInstance.UpdateLessonXML += OnUpdateLessonXML;
      _connectServerInstance.UpdateStoryboardXML += OnUpdateStoryboardXML;
      _connectServerInstance.CanvasImageRequest += OnCanvasImageRequest;

      // Hook up database change events
      StateData.DatabaseChanged += OnDatabaseChanged;
      // These StateData subscriptions push local changes out to connected clients.
      StateData.LessonReplaced += OnLessonReplaced;
      StateData.LessonUpdated += LessonUpdated;
      StateData.StoryboardChanged += OnStoryboardChanged;
      StateData.ProjectPropsChanged += OnProjectPropsChanged;
    }
    #endregion

    #region Public Methods
    /// <summary>Exposes the underlying ConnectServer instance so other features
    /// can subscribe to its events directly.</summary>
    public Impression.Connect.ConnectServer ServerInstance => _connectServerInstance;

    /// <summary>
    /// Runs the action synchronously on the application dispatcher when called from another thread,
    /// because Invoke blocks until the action finishes. It runs inline when already on that thread
    /// or when there is no Application. A null action is ignored.
    /// </summary>
    static void RunOnUiThread(Action action)
    {
      if (action == null) return;

      Dispatcher dispatcher = System.Windows.Application.Current?.Dispatcher;
      if (dispatcher != null && !dispatcher.CheckAccess())
      {
        dispatcher.Invoke(action);
        return;
      }

      action();
    }

    /// <summary>Launches an external application and registers it
    /// with the connect server.</summary>
    public ConnectApp AddApplication(Persistence.PersistedPropertiesCollection appInfo)
    {
      try
      {
        if (_connectServerInstance == null)
          return null;

        ConnectApp connectApp = new ConnectApp(1, appInfo);  // Version is no longer used for anything - let's use 1 as the default
        // Passes the main window's native handle as a 32-bit integer, together with the current
        // lesson id (empty when none) and the current storyboard id (null when none).
        WindowInteropHelper helper = new WindowInteropHelper(Window.GetWindow(Application.Current.MainWindow));
        IntPtr HWnd = helper.Handle;

        string activeSBID = StateData.Storyboard?.SBID;

        _connectServerInstance.LaunchApplication(connectApp, StateData.Lesson != null ? StateData.Lesson.LessonID : "", activeSBID, HWnd.ToInt32());
        return connectApp;
      }
      catch (Exception exc)
      {
        // Any failure shows an error and returns null instead of a ConnectApp.
        MessageBox.Show("ConnectServerManager AddApplication Error/n/n" + exc.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
        return null;
      }
    }

    /// <summary>Publishes the current in-memory state to all external subscribers (TextMaps, etc.).
    /// Call this after any local edit to ensure client applications stay in sync.</summary>
    public void StoryboardDataUpdated()
    {
      if (_connectServerInstance == null)
        return;

      try
      {
        // Nothing is sent unless both a storyboard and a lesson are current.
        Persistence.Storyboard sb = StateData.Storyboard;
        if (sb is null)
          return;

        Persistence.Lesson lesson = StateData.Lesson;
        if (lesson is null)
          return;

        _connectServerInstance.StoryboardUpdated(lesson.LessonID, sb.SBID);
      }
      catch (Exception e)
      {
        MessageBox.Show("ConnectServerManager StoryboardDataUpdated Error/n/n" + e.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }

    /// <summary>
    /// Overload for callers that already know the ids. It sends them as given, without comparing
    /// them to StateData.
    /// </summary>
    public void StoryboardDataUpdated(string lessonId, string sbid)
    {
      if (_connectServerInstance == null)
        return;

      try
      {
        _connectServerInstance.StoryboardUpdated(lessonId, sbid);
      }
      catch (Exception e)
      {
        MessageBox.Show("ConnectServerManager StoryboardDataUpdated Error/n/n" + e.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }

    public void PropertySelected(string propName, Persistence.PersistedPropertiesCollection ppc, string childElementName, string contentType)
    {
      // A blank property name, a null collection or an unnamed collection clears the selection on
      // clients instead of selecting. ClearPropertySelected does its own null-server check.
      if (string.IsNullOrWhiteSpace(propName) || ppc is null || string.IsNullOrWhiteSpace(ppc.Name))
      {
        ClearPropertySelected();
        return;
      }

      if (_connectServerInstance is null)
        return;

      try
      {
        _connectServerInstance.PropertySelected(propName, ppc, childElementName, contentType);
      }
      catch (Exception e)
      {
        MessageBox.Show("ConnectServerManager StoryboardDataUpdated Error\n\n" + e.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }

    public void ClearPropertySelected()
    {
      if (_connectServerInstance == null)
        return;

      try
      {
        _connectServerInstance.ClearPropertySelected();
      }
      catch (Exception e)
      {
        MessageBox.Show("ConnectServerManager ClearPropertySelected Error\n\n" + e.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }

    /// <summary>
    /// Tells the server the current lesson changed. Nothing is sent when no lesson is open.
    /// </summary>
    public void LessonDataUpdated()
    {
      if (_connectServerInstance == null)
        return;

      try
      {
        Persistence.Lesson lesson = StateData.Lesson;
        if (lesson is null)
          return;

        _connectServerInstance.LessonUpdated(lesson.LessonID);
      }
      catch (Exception e)
      {
        MessageBox.Show("ConnectServerManager LessonDataUpdated Error/n/n" + e.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }

    /// <summary>
    /// Re-sends LessonUpdated for the current lesson, or for an empty id when no lesson is open.
    /// </summary>
    public void FocusUpdated()
    {
      try
      {
        _connectServerInstance.LessonUpdated(StateData.Lesson?.LessonID ?? "");
      }
      catch (Exception e)
      {
        MessageBox.Show("ConnectServerManager OnLessonChanged Error/n/n" + e.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }

    /// <summary>
    /// Closes the database on the server and drops the reference, so every null-checked method
    /// becomes a no-op afterwards. If CloseDatabase throws, the field stays set.
    /// </summary>
    public void CloseAll()
    {
      if (_connectServerInstance == null)
        return;

      try
      {
        _connectServerInstance.CloseDatabase();
        _connectServerInstance = null;
      }
      catch (Exception e)
      {
        MessageBox.Show("ConnectServerManager CloseAll Error/n/n" + e.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }
    #endregion

    #region Event Handlers
    private void OnDatabaseChanged(object sender, EventArgs e)
    {
      if (_connectServerInstance == null)
        return;

      try
      {
        // Subscribers are told before the server switches databases.
        DatabaseChanging?.Invoke(this, new EventArgs());

        if (StateData.Database != null && StateData.Database != null)
        {
          // When a database is present, its session id is copied to the server and then the
          // database is opened. When no database is present, the server's database is closed.
          _connectServerInstance.SessionID = StateData.Database.SessionID;
          _connectServerInstance.OpenDatabase(StateData.Database);
        }
        else
          _connectServerInstance.CloseDatabase();
      }
      catch (Exception exc)
      {
        MessageBox.Show("ConnectServerManager OnDatabaseChanged Error/n/n" + exc.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }

    /// <summary>
    /// Passes the current database, which may be null, to the server without reopening it.
    /// </summary>
    public void UpdateDatabase()
    {
      try
      {
        _connectServerInstance.UpdateDatabase(StateData.Database);
      }
      catch (Exception exc)
      {
        MessageBox.Show("ConnectServerManager UpdateDatabase Error/n/n" + exc.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }

    /// <summary>
    /// If the new lesson is already the server's active lesson, only LessonUpdated is sent. A
    /// different lesson becomes active together with the current preview id. With no lesson, both
    /// active ids are set to empty.
    /// </summary>
    private void OnLessonReplaced(object sender, EventArgs e)
    {
      try
      {
        if (StateData.Lesson != null && StateData.Lesson != null)
        {
          if (StateData.Lesson.LessonID == _connectServerInstance.ActiveLessonID)
            _connectServerInstance.LessonUpdated(StateData.Lesson.LessonID);
          else
            _connectServerInstance.SetActiveLesson(StateData.Lesson.LessonID, PreviewStoryboardID);
        }
        else
          _connectServerInstance.SetActiveLesson("", "");
      }
      catch (Exception exc)
      {
        MessageBox.Show("ConnectServerManager OnLessonChanged Error/n/n" + exc.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }

    private void LessonUpdated(object sender, EventArgs e)
    {
      try
      {
        // Sends an empty id when no lesson is open.
        _connectServerInstance.LessonUpdated(StateData.Lesson?.LessonID ?? "");
      }
      catch (Exception exc)
      {
        MessageBox.Show("ConnectServerManager OnLessonChanged Error/n/n" + exc.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }

    private void OnStoryboardChanged(object sender, EventArgs e)
    {
      if (_connectServerInstance == null)
        return;

      try
      {
        // The flag consumes exactly one change event: the one caused by a client's own selection.
        if (_clientRequestedStoryboardChange)
        {
          _clientRequestedStoryboardChange = false;
          return;
        }

        if (StateData.Lesson == null)
          return;

        if (StateData.Storyboard != null && StateData.Storyboard != null)
        {
          // A real storyboard is only pushed while the server is on this lesson and shows a
          // different id. With no storyboard, ActiveSBID becomes the sentinel or an empty string
          // whatever lesson is active.
          if (_connectServerInstance.ActiveLessonID == StateData.Lesson.LessonID && _connectServerInstance.ActiveSBID != StateData.Storyboard.SBID)
            _connectServerInstance.ActiveSBID = StateData.Storyboard.SBID;
        }
        else
        {
          if (_connectServerInstance.ActiveSBID != PreviewStoryboardID)
            _connectServerInstance.ActiveSBID = PreviewStoryboardID;
        }
      }
      catch (Exception exc)
      {
        MessageBox.Show("ConnectServerManager OnStoryboardChanged Error/n/n" + exc.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }

    private void OnProjectPropsChanged(object sender, EventArgs e)
    {
      // Waits 100 ms of quiet at ApplicationIdle priority on the current dispatcher, so ten quick
      // property changes cause one ConfigurationUpdated.
      _debounceTimer.Debounce(100, p =>
      {
        if (_connectServerInstance == null)
          return;

        try
        {
          _connectServerInstance.ConfigurationUpdated();
          // After the configuration update, the open lesson is activated again on the server when
          // it is the active one, with the current preview id.
          if (StateData.Lesson != null && StateData.Lesson.LessonID == _connectServerInstance.ActiveLessonID)
            _connectServerInstance.SetActiveLesson(StateData.Lesson.LessonID, PreviewStoryboardID);
        }
        catch (Exception exc)
        {
          MessageBox.Show("ConnectServerManager OnProjectPropsChanged Error/n/n" + exc.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
        }
      }, null, DispatcherPriority.ApplicationIdle, null);
    }

    private void OnUpdateStoryboardXML(string StoryboardXML)
    {
      // Applies a storyboard edited by a client. It is skipped when the lesson is not editable,
      // when there is no server or no lesson, when parsing yields null, when the SBID is blank, or
      // when the open lesson does not already hold that SBID.
      RunOnUiThread(() =>
      {
        if (!StateData.CanEditLesson)
          return;

        if (_connectServerInstance == null)
          return;

        if (StateData.Lesson == null)
          return;

        try
        {
          Persistence.Storyboard clientSB = Persistence.Storyboard.FromXml(StoryboardXML);
          if (clientSB == null)
            return;

          string newSBID = clientSB.SBID ?? "";
          if (string.IsNullOrWhiteSpace(newSBID))
            return;

          if (!StateData.Lesson.Storyboards.Contains(newSBID))
            return;

          // The prior version is cloned before Add, so DataChanged can report the state before the
          // edit.
          Persistence.Storyboard origSB = (Persistence.Storyboard)StateData.Lesson.Storyboards[newSBID]?.Clone();

          // Stores the parsed storyboard under an id the lesson already has, and the change is
          // reported as Modified.
          StateData.Lesson.Storyboards.Add(clientSB);

          // If the edited storyboard is the one on display, the display switches to the client's
          // version.
          if (StateData.Storyboard != null && StateData.Storyboard != null && StateData.Storyboard.SBID == newSBID)
            StateData.Storyboard = clientSB;
          Persistence.Storyboard newSB = (Persistence.Storyboard)clientSB.Clone();
          DataChanged?.Invoke(this, new DataChangedEventArgs("Storyboard", newSB, origSB, DataChangeTypes.Modified, null, null, null));
          // The update is echoed to clients only while the server's active lesson is this one.
          if (_connectServerInstance.ActiveLessonID == StateData.Lesson.LessonID)
            _connectServerInstance.StoryboardUpdated(StateData.Lesson.LessonID, newSBID);
        }
        catch (Exception e)
        {
          MessageBox.Show("ConnectServerManager OnUpdateStoryboardXML Error/n/n" + e.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
        }
      });
    }

    private void OnUpdateLessonXML(string LessonXML)
    {
      // Replaces the whole open lesson with one a client sent. The replacement is accepted only
      // when editing is allowed and the parsed LessonID equals the open lesson's id.
      RunOnUiThread(() =>
      {
        if (!StateData.CanEditLesson)
          return;

        if (_connectServerInstance == null)
          return;

        try
        {
          // Cloned before parsing, so the prior state survives the replacement.
          Persistence.Lesson origLesson = (Persistence.Lesson)StateData.Lesson?.Clone();
          Persistence.Lesson newLesson = Persistence.Lesson.FromXml(LessonXML);

          if (newLesson == null)
            return;

          if (newLesson == null)
            return;

          if (StateData.Lesson == null)
          {
            return;
          }

          if (StateData.Lesson == null)
            return;

          if (StateData.Lesson.LessonID != newLesson.LessonID)
            return;

          // The clone goes into DataChanged, while the parsed instance becomes the live
          // StateData.Lesson.
          Persistence.Lesson newLessonCopy = (Persistence.Lesson)newLesson.Clone();
          StateData.Lesson = newLesson;
          DataChanged?.Invoke(this, new DataChangedEventArgs("Lesson", newLessonCopy, origLesson, DataChangeTypes.Replaced, null, null, null));
          if (_connectServerInstance.ActiveLessonID == StateData.Lesson.LessonID)
            _connectServerInstance.LessonUpdated(StateData.Lesson.LessonID);
        }
        catch (Exception e)
        {
          MessageBox.Show("ConnectServerManager OnUpdateLessonXML Error/n/n" + e.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
        }
      });
    }

    /// <summary>
    /// Answers synchronously through the ref parameter. For a lesson other than the open one, or
    /// when no lesson is open, LessonXML keeps whatever the caller passed.
    /// </summary>
    private void OnLessonXMLRequest(string LessonID, ref string LessonXML)
    {
      if (StateData.Lesson == null)
        return;

      if (StateData.Lesson.LessonID != LessonID)
        return;

      var lesson = StateData.Lesson.ToXml(null, false, true);
      // When the project supports classification, the value computed from the lesson and project
      // properties is written as an attribute. An empty result removes the attribute.
      if (ProjectProperties.Classification.GetBoolean("SupportsClassification", false))
      {
        string classification = cytaRio.ClassificationCalculator.CalculateClassification(StateData.Lesson, ProjectProperties.GetCollection());
        if (string.IsNullOrEmpty(classification))
          lesson.RemoveAttribute("classification");
        else
          lesson.SetAttribute("classification", classification);
      }
      LessonXML = lesson.OuterXml;
    }

    /// <summary>
    /// Looks only in the open lesson. For an unknown SBID or no lesson, SBXML is left as passed.
    /// </summary>
    private void OnStoryboardXMLRequest(string SBID, ref string SBXML)
    {
      if (StateData.Lesson == null)
        return;
      if (StateData.Lesson.Storyboards.Contains(SBID))
        SBXML = StateData.Lesson.Storyboards[SBID].ToXmlString(true);
    }

    /// <summary>
    /// Renders on the UI thread. RunOnUiThread blocks, so renderedPath is final before it is copied
    /// to the ref parameter.
    /// </summary>
    private void OnCanvasImageRequest(string LessonID, string SBID, int Scale, ref string ImagePath)
    {
      string renderedPath = "";

      RunOnUiThread(() =>
      {
        try
        {
          // A mismatched lesson, a missing storyboard or a renderer exception all yield an empty
          // path instead of an error dialog.
          if (StateData.Lesson == null)
            return;
          if (StateData.Lesson.LessonID != LessonID)
            return;
          if (!StateData.Lesson.Storyboards.Contains(SBID))
            return;

          Persistence.Storyboard sb = StateData.Lesson.Storyboards[SBID];
          if (sb is null)
            return;

          renderedPath = ImpressionCanvas.CanvasRenderer.Render(sb, StateData.Lesson, StateData.Database, StateData.ProjectProps, GetCanvasImagePath(LessonID, SBID), Scale);
        }
        catch
        {
          renderedPath = "";
        }
      });

      ImagePath = renderedPath ?? "";
    }

    /// <summary>
    /// Example: lesson "L1" and storyboard "S:2" give CanvasImages\L1_S_2.png under
    /// LocalApplicationData\Sybemex\Impression\Scribe. The same pair always maps to the same file.
    /// </summary>
    private static string GetCanvasImagePath(string lessonId, string sbid)
    {
      string scribeFolder = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
        "Sybemex",
        "Impression",
        "Scribe");
      string canvasFolder = Path.Combine(scribeFolder, "CanvasImages");
      return Path.Combine(canvasFolder, MakeFileSafe(lessonId) + "_" + MakeFileSafe(sbid) + ".png");
    }

    /// <summary>
    /// A null or blank value becomes "none". Each character invalid in a file name is swapped
    /// one-for-one for '_', so "A/B" becomes "A_B" and the length is kept.
    /// </summary>
    private static string MakeFileSafe(string value)
    {
      if (string.IsNullOrWhiteSpace(value))
        return "none";

      StringBuilder sb = new StringBuilder(value.Length);
      char[] invalidChars = Path.GetInvalidFileNameChars();
      foreach (char c in value)
        sb.Append(Array.IndexOf(invalidChars, c) >= 0 ? '_' : c);
      return sb.ToString();
    }

    // Fires when an external client requests to navigate to a specific storyboard
    private void OnClientSelectStoryboard(string SBID)
    {
      // Runs on the UI thread. An SBID the open lesson does not hold (a null lookup) is ignored.
      RunOnUiThread(() =>
      {
        if (_connectServerInstance == null)
          return;

        try
        {
          if (StateData.Lesson == null)
            return;

          Persistence.Storyboard targetSB = StateData.Lesson.Storyboards[SBID];
          if (targetSB == null)
            return;

          if (StateData.Storyboard != null)
          {
            // A storyboard is already displayed - update local state directly
            if (StateData.Storyboard.SBID != SBID)
            {
              // The flag is set before the assignment, so the storyboard-changed handling that
              // follows skips pushing the same id back to the server.
              _clientRequestedStoryboardChange = true;
              StateData.Storyboard = targetSB;
            }
            else
              _connectServerInstance.ActiveSBID = SBID;
          }
          else
          {
            // No storyboard is displayed - accept the client request only if the storyboard
            // is actually included in a map
            if (StateData.Lesson.Maps.Any(map => map != null && map.Contains(SBID)))
            {
              // Same flag use as above, for the case where no storyboard was displayed.
              _clientRequestedStoryboardChange = true;
              StateData.Storyboard = targetSB;
            }
          }
        }
        catch (Exception e)
        {
          // Failures are shown to the user and the local selection is left as it was.
          MessageBox.Show("ConnectServerManager OnClientSelectStoryboard Error\n\n" + e.Message, "Connect Server Manager Error", MessageBoxButton.OK, MessageBoxImage.Error);
        }
      });
    }
    #endregion
  }
}
