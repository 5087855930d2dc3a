/*
 * Validates a SQL connector database or a content database and keeps a reference to the last one
 * passed in. Each held database sits behind a synchronized property whose setter moves the
 * ValidationStageBegin and ValidationStageComplete subscriptions from the old object to the new
 * one, so only the held database is listened to. A validation exception is turned into a status
 * message and a failure report, and the held reference is cleared.
 */
using System;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using Xceed.Wpf.Toolkit;
using Impression.Components;
using Impression.DB;
namespace ImpressionScribe
{
  // This class is designed to validate databases
  public class DatabaseValidator
  {
    #region Private Properties
    /// <summary>
    /// Getter and setter are synchronized on this instance. Assigning the same object again
    /// unsubscribes and then resubscribes it, so its handlers are never attached twice.
    /// </summary>
    private SQLConnectorDatabase _connectorDB
    {
      [MethodImpl(MethodImplOptions.Synchronized)]
      get
      {
        return __connectorDB;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        if (__connectorDB != null)
        {
          __connectorDB.ValidationStageBegin -= new Impression.DB.ValidationStageBeginEventHandler(OnValidationStageBegin);
          __connectorDB.ValidationStageComplete -= new Impression.DB.ValidationStageCompleteEventHandler(OnValidationStageComplete);
        }
        __connectorDB = value;
        if (__connectorDB != null)
        {
          __connectorDB.ValidationStageBegin += new Impression.DB.ValidationStageBeginEventHandler(OnValidationStageBegin);
          __connectorDB.ValidationStageComplete += new Impression.DB.ValidationStageCompleteEventHandler(OnValidationStageComplete);
        }
      }
    }
    /// <summary>
    /// Backing field. Only the property should assign it, so the event wiring stays consistent.
    /// </summary>
    private SQLConnectorDatabase __connectorDB = null;

    /// <summary>
    /// Same synchronized, event-moving pattern as _connectorDB, applied to the content database.
    /// </summary>
    private ContentDatabase _contentDB
    {
      [MethodImpl(MethodImplOptions.Synchronized)]
      get
      {
        return __contentDB;
      }
      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        if (__contentDB != null)
        {
          __contentDB.ValidationStageBegin -= new Impression.DB.ValidationStageBeginEventHandler(OnValidationStageBegin);
          __contentDB.ValidationStageComplete -= new Impression.DB.ValidationStageCompleteEventHandler(OnValidationStageComplete);
        }
        __contentDB = value;
        if (__contentDB != null)
        {
          __contentDB.ValidationStageBegin += new Impression.DB.ValidationStageBeginEventHandler(OnValidationStageBegin);
          __contentDB.ValidationStageComplete += new Impression.DB.ValidationStageCompleteEventHandler(OnValidationStageComplete);
        }
      }
    }
    private ContentDatabase __contentDB = null;
    #endregion

    #region Constructors
    public DatabaseValidator()
    {
    }
    #endregion

    #region Public Properties
    // Validates the connector database
    public SQLConnectorDatabase ConnectorDB
    {
      get
      {
        return _connectorDB;
      }
    }
    /// <summary>
    /// Setting null detaches the validation handlers from the previously held connector.
    /// </summary>
    public void ClearConnectorDB(bool clearDisplay = true)
    {
      _connectorDB = null;
    }
    /// <summary>
    /// The connector is held before any check, so a connector that fails validation stays
    /// referenced, while null clears it. The method returns true only when Validate(true) passes
    /// and at least one accessible content database exists.
    /// </summary>
    public bool ValidateConnector(SQLConnectorDatabase connector)
    {
      try
      {
        _connectorDB = connector;

        if (connector == null)
          return false;

        if (!connector.Validate(true))
          return false;

        if (connector.GetAccessibleContentDatabases().Count == 0)                       // Validated ok // There are no accessible content databases
        {
          if (connector.GetContentDatabases().Count > 0)                                       // But there ARE attached content databases
          {
            return false;
          }
          else
            return false;      // There are no content databases, so this particular error is irreversable and no longer a problem
        }

        return true;
      }
      catch (Exception exc)
      {
        // Reports the innermost exception's message and drops the held connector before returning
        // false.
        DatabaseInitializer.SetStatusMessage(exc.GetBaseException().Message);
        _connectorDB = null;
        DatabaseFailure.Report("validate the database", exc, false);
        return false;
      }
    }

    // Validates the content database
    public ContentDatabase ContentDB
    {
      get
      {
        return _contentDB;
      }
    }
    public void ClearContentDB(bool clearDisplay = true)
    {
      _contentDB = null;
    }
    /// <summary>
    /// Holds the content database first, then returns true only if Validate(true) passes. An
    /// exception clears it and reports the failure.
    /// </summary>
    public bool ValidateContent(ContentDatabase content)
    {
      try
      {
        _contentDB = content;

        if (content == null)
          return false;

        if (!content.Validate(true))
        {
          return false;
        }

        return true;
      }
      catch (Exception exc)
      {
        DatabaseInitializer.SetStatusMessage(exc.GetBaseException().Message);
        _contentDB = null;
        DatabaseFailure.Report("validate the database", exc, false);
        return false;
      }
    }
    #endregion

    #region Event Handlers
    /// <summary>
    /// Receives stage events from whichever database is currently held. Both handlers currently
    /// ignore them.
    /// </summary>
    private void OnValidationStageBegin(object sender, Impression.DB.ValidationStageBeginEventArgs e)
    {
    }
    private void OnValidationStageComplete(object sender, Impression.DB.ValidationStageCompleteEventArgs e)
    {
    }
    #endregion
  }
}
