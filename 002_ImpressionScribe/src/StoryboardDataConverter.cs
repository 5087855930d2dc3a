/*
 * Converts a legacy course in place on a BackgroundWorker: it walks the lessons in linear course
 * order, assigns each storyboard a category from its SBType, and saves each lesson with its
 * children. Canvas storyboards also have their action values moved into nested property
 * collections and their completeWhen tokens renamed, and rich text storyboards have their RTF
 * rewritten as HTML. Categories passed in per template override the built-in ones. An error in one
 * lesson is recorded in the problem list and the walk moves on; the completion event reports
 * success only when that list is empty.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Threading;
using System.Windows;
using System.Windows.Documents;
using Impression.DB;
using Impression.Persistence;

namespace ImpressionScribe
{
  internal class StoryboardDataConverter
  {
    private readonly ContentDatabase _database;
    /// <summary>
    /// Raised on the worker thread after each canvas storyboard with the running count of canvas
    /// storyboards, so handlers that touch the UI must marshal to it.
    /// </summary>
    public StoryboardDataConversionStatusEventHandler StoryboardDataConversionStatus;
    /// <summary>
    /// Raised once from the worker's completion with the success flag and the problem list.
    /// </summary>
    public StoryboardDataConversionCompleteEventHandler CourseDataConversionComplete;
    /// <summary>
    /// Keys are compared without case, so a template "Quiz" matches SBType "QUIZ".
    /// </summary>
    private Dictionary<string, StoryboardCategories> _templateCategories = new Dictionary<string, StoryboardCategories>(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Filled by the worker and handed to completion subscribers as the same list.
    /// </summary>
    private List<string> _problems = new List<string>();

    public StoryboardDataConverter(ContentDatabase db, IDictionary<string, StoryboardCategories> templateCategories = null)
    {
      _database = db;
      // Entries are copied, so later changes to the caller's dictionary have no effect; keys
      // differing only in case collapse to the last one.
      if (templateCategories != null)
      {
        foreach (var entry in templateCategories)
          _templateCategories[entry.Key] = entry.Value;
      }
    }

    /// <summary>
    /// Returns at once; results arrive through the two events.
    /// </summary>
    public void BeginConversion()
    {
      using (BackgroundWorker backgroundWorker = new BackgroundWorker())
      {
        backgroundWorker.DoWork += ConvertLessons;
        backgroundWorker.RunWorkerCompleted += OnConverterProcessingWorkerComplete;
        backgroundWorker.RunWorkerAsync();
      }
    }

    /// <summary>
    /// Storyboard changes are made on the loaded lesson objects and reach the database only through
    /// SaveData at the end of each lesson.
    /// </summary>
    private void ConvertLessons(object sender, DoWorkEventArgs e)
    {
      try
      {
        CourseMap linearMap = _database.Course.GetCourseMap().GetLinearMap();
        string currentLesson = linearMap.FirstLessonID();
        int num = 0;
        // The loop runs linearMap.Length times, following NextLinearOf from the first lesson
        // rather than indexing the map.
        for (int index = 0; index < linearMap.Length; ++index)
        {
          Lesson lesson = null;
          // Anything thrown for this lesson, including a rethrown RTF error, skips SaveData, so
          // none of this lesson's changes are saved, and is logged under its title or, without
          // one, its ID.
          try
          {
            lesson = _database.Lessons.GetLesson(currentLesson);
            // A lesson with no maps keeps its storyboards as they were but is still saved.
            if (lesson.Maps.Length > 0)
            {
              foreach (Storyboard storyboard in lesson.Storyboards)
              {
                // Matching goes through ToLower, so "Canvas" and "CANVAS" both take the canvas
                // branch.
                switch (storyboard.SBType.ToLower())
                {
                  case "canvas":
                    storyboard.Category = StoryboardCategories.Activity;
                    // Refactor the actions into Persisted Properties Collections
                    foreach (ChildElement child in storyboard.Children)
                    {
                      // The action type picks one top-level value to move; for "jump" the
                      // Destination location is removed from the child and stored under
                      // "Destination" in a new "Jump" collection set on the child. A missing value
                      // leaves the child unchanged.
                      string addonType = child.GetString("actionType", string.Empty);
                      if (!string.IsNullOrEmpty(addonType))
                      {
                        switch (addonType.ToLower()) {
                          case "popuptext":
                            string t = child.GetString("Popuptext", null);
                            if (t != null)
                            {
                              child.Remove("Popuptext");
                              var ppc = new PersistedPropertiesCollection("Popuptext");
                              ppc.SetString("Popuptext", t);
                              child.SetPPC("Popuptext", ppc);
                            }
                            break;
                          case "popupgraphic":
                            var g = child.GetAsset("PopupGraphic", null);
                            if (g != null)
                            {
                              child.Remove("PopupGraphic");
                              var ppc = new PersistedPropertiesCollection("PopupGraphic");
                              ppc.SetAsset("PopupGraphic", g);
                              child.SetPPC("PopupGraphic", ppc);
                            }
                            break;
                          case "command":
                            string c = child.GetString("Command", null);
                            if (c != null)
                            {
                              child.Remove("Command");
                              var ppc = new PersistedPropertiesCollection("Command");
                              ppc.SetString("Command", c);
                              child.SetPPC("Command", ppc);
                            }
                            break;
                          // Here the collection name differs from the moved key: Range goes into
                          // DisplayRange.
                          case "displayrange":
                            LocationData r = child.GetLocation("Range", null);
                            if (r != null)
                            {
                              child.Remove("Range");
                              var ppc = new PersistedPropertiesCollection("DisplayRange");
                              ppc.SetLocation("Range", r);
                              child.SetPPC("DisplayRange", ppc);
                            }
                            break;
                          case "jump":
                            LocationData j = child.GetLocation("Destination", null);
                            if (j != null)
                            {
                              child.Remove("Destination");
                              var ppc = new PersistedPropertiesCollection("Jump");
                              ppc.SetLocation("Destination", j);
                              child.SetPPC("Jump", ppc);
                            }
                            break;
                          case "playsound":
                            var s = child.GetAsset("Sound", null);
                            if (s != null)
                            {
                              child.Remove("Sound");
                              var ppc = new PersistedPropertiesCollection("PlaySound");
                              ppc.SetAsset("Sound", s);
                              child.SetPPC("PlaySound", ppc);
                            }
                            break;
                          case "hyperlink":
                            string h = child.GetString("Hyperlink", null);
                            if (h != null)
                            {
                              child.Remove("Hyperlink");
                              var ppc = new PersistedPropertiesCollection("Hyperlink");
                              ppc.SetString("Hyperlink", h);
                              child.SetPPC("Hyperlink", ppc);
                            }
                            break;
                        }
                      }
                    }

                    // Rename completeWhen words
                    string completeWhen = storyboard.Properties.GetString("completeWhen", "").ToLower();
                    // The whole string is lowercased, either old token is removed and the new one
                    // appended, so "popupsshown;timer;" becomes "timer;canvasActionsComplete;";
                    // without either token nothing is written back.
                    if (completeWhen.Contains("popupsshown;") || completeWhen.Contains("commandscomplete;"))
                    {
                      completeWhen = completeWhen.Replace("popupsshown;", "");
                      completeWhen = completeWhen.Replace("commandscomplete;", "");
                      completeWhen = completeWhen + "canvasActionsComplete;";
                      storyboard.Properties.SetString("completeWhen", completeWhen);
                    }

                    // Counts only canvas storyboards; other types raise no status event.
                    num++;
                    this.StoryboardDataConversionStatus?.Invoke(this, new StoryboardConversionStatusEventArgs(num));
                    break;
                  case "richtext":
                    storyboard.Category = StoryboardCategories.Passive;
                    string rtfText = storyboard.Properties.GetString("rtfText", "");
                    // Convert any RTF to HTML
                    string xaml = string.Empty;
                    // An empty or missing rtfText is left untouched.
                    if (!string.IsNullOrEmpty(rtfText))
                    {
                      // RTF is loaded into a FlowDocument and saved back as XAML, which the HTML
                      // converter then reads. StreamWriter uses UTF-8 here, and the RTF reader
                      // takes the encoding from the RTF itself. The WPF document objects need a
                      // single-threaded apartment, so this runs on its own STA thread.
                      Exception rtfError = null;
                      var rtfThread = new Thread(() =>
                      {
                      try
                      {
                      var document = new FlowDocument();
                      var range = new TextRange(document.ContentStart, document.ContentEnd);
                      using (var rtfStream = new MemoryStream())
                      {
                        using (var streamWriter = new StreamWriter(rtfStream))
                        {
                          streamWriter.Write(rtfText);
                          streamWriter.Flush();
                          rtfStream.Seek(0, SeekOrigin.Begin);
                          range.Load(rtfStream, DataFormats.Rtf);
                        }
                      }
                      using (var xamlStream = new MemoryStream())
                      {
                        range = new TextRange(document.ContentStart, document.ContentEnd);
                        range.Save(xamlStream, DataFormats.Xaml);
                        xamlStream.Seek(0, SeekOrigin.Begin);
                        using (var reader = new StreamReader(xamlStream))
                        {
                          xaml = reader.ReadToEnd();
                        }
                      }
                      }
                      catch (Exception rtfException)
                      {
                        rtfError = rtfException;
                      }
                      });
                      rtfThread.SetApartmentState(ApartmentState.STA);
                      rtfThread.Start();
                      // Join blocks the worker until the STA thread finishes, so xaml and rtfError
                      // are set before they are read.
                      rtfThread.Join();
                      // The error is rethrown on the worker thread so the lesson's catch records
                      // it.
                      if (rtfError != null)
                        throw rtfError;
                      string html = HTMLConverter.HtmlFromXamlConverter.ConvertXamlToHtml(xaml);
                      // The HTML replaces the RTF under the same property name.
                      storyboard.Properties.SetString("rtfText", html);
                    }
                    break;
                  case "menu":
                    storyboard.Category = StoryboardCategories.Navigational;
                    break;
                  case "time sequencer":
                  case "audio sequencer":
                  case "audiosequencer":
                  case "timesequencer":
                    storyboard.Category = StoryboardCategories.Activity;
                    break;
                  case "command sequencer":
                  case "commandsequencer":
                  case "command":
                    storyboard.Category = StoryboardCategories.Analytical;
                    break;
                  case "title":
                  case "summary":
                    storyboard.Category = StoryboardCategories.Title;
                    break;
                  case "flashvideo":
                  case "flashobject":
                  case "placeholder":
                    storyboard.Category = StoryboardCategories.Passive;
                    break;
                  case "container":
                    storyboard.Category = StoryboardCategories.Container;
                    break;
                  case "multiple-choice text":
                  case "multiple-choice graphics":
                  case "matching text to text":
                  case "matching text to graphics":
                    storyboard.Category = StoryboardCategories.Assessment;
                    break;
                  case "simulation":
                    storyboard.Category = StoryboardCategories.Interactive;
                    break;
                  // Any other SBType starts as Unknown and can only get a category from the
                  // template map below.
                  default:
                    // Custom category.  Search for templates matching SBType
                    storyboard.Category = StoryboardCategories.Unknown;
                    break;
                }
                // Template categories override every type, built-in ones too, unless the
                // template's category is Unknown; a "canvas" storyboard mapped to Assessment ends
                // up Assessment.
                if (storyboard.SBType != null && _templateCategories.TryGetValue(storyboard.SBType, out var templateCategory))
                {
                  if (templateCategory != StoryboardCategories.Unknown)
                    storyboard.Category = templateCategory;
                }
              }
            }
            _database.Lessons.SaveData(lesson, saveChildren: true);
          }
          catch (Exception lessonException)
          {
            var name = lesson != null && !string.IsNullOrWhiteSpace(lesson.Title) ? lesson.Title : currentLesson;
            _problems.Add($"Lesson \"{name}\": {lessonException.Message}");
          }
          // The next lesson is found even after a failure, so one bad lesson does not end the
          // walk.
          currentLesson = linearMap.NextLinearOf(currentLesson);
        }
        // True only when no lesson reported a problem.
        e.Result = _problems.Count == 0;
      }
      catch (Exception ex)
      {
        // Reached when reading or walking the course map fails; lessons already saved stay saved.
        _problems.Add("The conversion stopped: " + ex.Message);
        e.Result = false;
      }
    }

    private void OnConverterProcessingWorkerComplete(object sender, RunWorkerCompletedEventArgs e)
    {
      // Success needs no worker error and a Boolean true result; a worker error is also added to
      // the problems.
      var success = e.Error == null && e.Result is bool b && b;
      if (e.Error != null)
        _problems.Add("The conversion stopped: " + e.Error.Message);
      this.CourseDataConversionComplete?.Invoke(this, new StoryboardDataConversionCompleteEventArgs(success, _problems));
    }
  }
}
