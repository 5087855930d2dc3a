/*
 * Applies one recorded editor change, held in an UndoRedoItem, back onto the open lesson data and
 * onto the editor controls that show it. Do writes the item's OriginalData and Undo writes its
 * ChangedData. Each picks a branch by ChangeType, and most branches follow the same pattern: write
 * the stored value into the lesson, storyboard, element or property collection the item
 * references, then refresh the control, container or parent sequencer the item points to. Do
 * reports failure through its bool result, FailureReason and a log entry; Undo reports failure
 * through its bool result and a message box. Both read the single item in _undoRedoItem and the
 * shared StateData, ActiveWindows and settings state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Impression.Persistence;
using Impression.Editors;
using Impression.Editors.DataEditors;
using ImpressionScribe.UserControls;
using System.Windows;
using ImpressionScribe.UndoRedo;
using Impression.Components;
using Impression.Editors.DataEditors.UserControls;
using ImpressionScribe.Dialogs;
using System.ComponentModel;
using ImpressionCanvas;

namespace ImpressionScribe.UndoRedo
{
  /// <summary>
  /// One instance wraps one history entry. Do and Undo run largely parallel switches; they differ
  /// mainly in which payload property they apply and in how they report failure.
  /// </summary>
  public class DataUpdateCommand : ICommand<UndoRedoItem>
  {
    /// <summary>
    /// The history entry that both directions read. It is stored as given, so whatever the caller
    /// later does to that item is what the next Do or Undo sees.
    /// </summary>
    private UndoRedoItem _undoRedoItem;
    /// <summary>
    /// No validation on set. A null value makes Do fail with the unavailable-entry reason. Undo
    /// reads ChangeType before its try block, so the item must be non-null when Undo is called.
    /// </summary>
    public UndoRedoItem Item
    {
      get
      {
        return _undoRedoItem;
      }
      set
      {
        _undoRedoItem = value;
      }
    }
    /// <summary>
    /// Leaves the entry empty. Item must be assigned before Undo is called, and Do on an empty
    /// command returns false with a reason.
    /// </summary>
    public DataUpdateCommand()
    {
      _undoRedoItem = null;
    }

    public DataUpdateCommand(UndoRedoItem item)
    {
      _undoRedoItem = item;
    }

    /// <summary>
    /// Written only on the Do path and cleared at the start of every Do. After a failed Do it holds
    /// the FailRedo text, a caught exception's message, or the generic mismatch text. Undo never
    /// touches it.
    /// </summary>
    public string FailureReason { get; private set; }

    /// <summary>
    /// Redo entry point. It wraps DoCore so that every failure comes back as false with a non-empty
    /// FailureReason and one trace line; DoCore itself never throws out of this call.
    /// </summary>
    public virtual bool Do()
    {
      // Clearing first keeps a reason from an earlier failed Do from being reported for this call.
      FailureReason = null;
      // A missing item is rejected here because DoCore reads the item's members without checking
      // it for null.
      bool succeeded = _undoRedoItem != null ? DoCore() : FailRedo("The saved history entry is unavailable.");
      if (!succeeded)
      {
        // Every FailRedo call passes text, so this fallback only applies when DoCore caught an
        // exception whose message was null or empty.
        if (string.IsNullOrEmpty(FailureReason))
          FailureReason = "The saved change does not match the current editor state.";
        // The null-conditional chain lets this trace run even in the missing-item case. When
        // DoCore caught an exception, two lines are logged: the full exception there, then this
        // summary.
        TraceRedo("UndoRedo redo failed: type=" + _undoRedoItem?.ChangeType.ToString() +
            " property=" + _undoRedoItem?.PropertyName + " lessonPresent=" + (StateData.Lesson != null) +
            " storyboardPresent=" + (_undoRedoItem?.Storyboard != null) + " sourceCollectionPresent=" +
            (_undoRedoItem?.SourceCollection != null) + " payloadType=" + _undoRedoItem?.OriginalData?.GetType().FullName +
            " containerType=" + _undoRedoItem?.ControlContainer?.GetType().FullName + " reason=" + FailureReason);
      }
      return succeeded;
    }

    /// <summary>
    /// Logger errors are swallowed so that a logging failure cannot turn a redo result into a
    /// thrown exception.
    /// </summary>
    private static void TraceRedo(string message)
    {
      try { Logger.LogText(message); } catch { }
    }

    /// <summary>
    /// Records the reason and returns false, so branches can exit with a single `return
    /// FailRedo(...)`.
    /// </summary>
    private bool FailRedo(string reason)
    {
      FailureReason = reason;
      return false;
    }

    /// <summary>
    /// Switches on ChangeType and writes OriginalData into the target the item names. Any exception
    /// becomes false, with the exception message as the reason. A branch that completes returns
    /// true even if it found nothing to change, for example a storyboard that is not in the lesson.
    /// </summary>
    private bool DoCore()
    {
      DataChangeTypes changeType = _undoRedoItem.ChangeType;
      try
      {
        switch (changeType)
        {
          // After the property-specific write, the storyboard editor in ControlContainer is
          // refreshed for PropertyName. Casting a null container gives null, so the refresh is
          // skipped. A container of any other type throws, and the redo then fails.
          case DataChangeTypes.NoteWhenChanged:
            // Lower-casing makes the name match case-insensitive. A null PropertyName throws here
            // and is reported as a failure.
            switch (_undoRedoItem.PropertyName.ToLower())
            {
              case "title":
                _undoRedoItem.Storyboard.Title = _undoRedoItem.OriginalData.ToString();
                break;
              case "identifier":
                _undoRedoItem.Storyboard.Identifier = _undoRedoItem.OriginalData.ToString();
                break;
              // Any other property name expects OriginalData to be a whole Storyboard. That
              // storyboard replaces the lesson's entry with the same SBID and becomes the current
              // storyboard. If the payload is not a Storyboard, or its SBID is not in the lesson,
              // nothing changes and the result is still true.
              default:
                if (StateData.Lesson == null) return FailRedo("The lesson is no longer open.");
                Storyboard storedStoryboard = _undoRedoItem.OriginalData as Storyboard;
                if (storedStoryboard != null && StateData.Lesson.Storyboards.Contains(storedStoryboard.SBID))
                {
                  // Removing by SBID before adding leaves the collection holding only the stored
                  // instance for that id.
                  StateData.Lesson.Storyboards.Remove(storedStoryboard.SBID);
                  StateData.Lesson.Storyboards.Add(storedStoryboard);
                  StateData.Storyboard = storedStoryboard;
                }
                break;
            }

            ((StoryboardEditor)_undoRedoItem.ControlContainer)?.UpdateStoryboardProperty(_undoRedoItem.PropertyName);

            break;
          // Whole-lesson changes: OriginalData is a Lesson, and a clone of it, not the stored
          // object, becomes the open lesson. A payload that is not a Lesson is a no-op that still
          // succeeds.
          case DataChangeTypes.LessonChange:
          case DataChangeTypes.LessonPropertiesChange:
            Lesson lesson = _undoRedoItem.OriginalData as Lesson;
            if (lesson != null)
              StateData.Lesson = (Lesson)lesson.Clone();
            break;
          // Map changes swap the lesson's entire map collection for the stored one. This needs an
          // open lesson. It only acts when ControlContainer is a LessonMapController; with any
          // other container nothing happens and the result is still true.
          case DataChangeTypes.MapAddedOrRemoved:
          case DataChangeTypes.MapChanged:
          case DataChangeTypes.StoryboardMoveNextPrevious:
          case DataChangeTypes.StoryboardAdded:
          case DataChangeTypes.MapAdded:
          case DataChangeTypes.MapRemoved:
          case DataChangeTypes.MapProperties:
            if (StateData.Lesson == null) return FailRedo("The lesson is no longer open.");
            LessonMapController lessonMapController = _undoRedoItem.ControlContainer as LessonMapController;
            if (lessonMapController != null)
            {
              // The stored collection is assigned directly, unlike the lesson case above, which
              // clones.
              StateData.Lesson.Maps = (LessonMapCollection)_undoRedoItem.OriginalData;
              // For MapRemoved, selection moves to a neighbour of the item's storyboard in each
              // ChangedData map that contains it: the next in linear order, else the previous. If
              // several maps contain it, the last one scanned decides. If it has no neighbours,
              // LastSelected is left unchanged. For other change types, LastSelected becomes the
              // item's storyboard SBID.
              if (changeType == DataChangeTypes.MapRemoved)
              {
                if (_undoRedoItem.Storyboard != null)
                {
                  foreach (LessonMap map in (LessonMapCollection)_undoRedoItem.ChangedData)
                  {
                    if (map.Contains(_undoRedoItem.Storyboard.SBID))
                    {
                      if (map.NextLinearOf(_undoRedoItem.Storyboard) != null)
                        Properties.Settings.Default.LastSelected = map.NextLinearOf(_undoRedoItem.Storyboard);
                      else if (map.PreviousLinearOf(_undoRedoItem.Storyboard) != null)
                        Properties.Settings.Default.LastSelected = map.PreviousLinearOf(_undoRedoItem.Storyboard);
                    }
                  }
                }
              }
              else if (_undoRedoItem.Storyboard != null)
                Properties.Settings.Default.LastSelected = _undoRedoItem.Storyboard.SBID;

              StateData.Lesson = StateData.Lesson;
              // The map view is rebuilt from the same collection that was just put on the lesson.
              lessonMapController.RefreshMap((LessonMapCollection)_undoRedoItem.OriginalData);
            }
            break;
          // Removes every non-null storyboard listed in ChangedData from the open lesson; Undo
          // adds them back. A null lesson throws here and is reported as a failure.
          case DataChangeTypes.StoryboardDeleted:
            foreach (Storyboard sb in (StoryboardCollection)_undoRedoItem.ChangedData)
            {
              if (sb != null)
                StateData.Lesson.Storyboards.Remove(sb);
            }
            break;
          case DataChangeTypes.StoryboardImported:
            StoryboardCollection sbs = (StoryboardCollection)_undoRedoItem.ChangedData;
            break;
          case DataChangeTypes.InteractionAdd:
          case DataChangeTypes.InteractionDelete:
          case DataChangeTypes.InteractionMoveUp:
          case DataChangeTypes.ChildElementMoved:
            // OriginalData holds a full snapshot of a child list, and SourceCollection is the live
            // list it replaces. Both must be present; otherwise the redo fails before anything is
            // modified.
            ChildElementCollection childElements = _undoRedoItem.OriginalData as ChildElementCollection;
            if (childElements == null) return FailRedo("The saved child collection or its destination is unavailable.");
            var sourceCollection = _undoRedoItem.SourceCollection;
            if (sourceCollection == null) return FailRedo("The saved child collection or its destination is unavailable.");
            // Clear followed by InsertRange at index 0 replaces the contents in place, in snapshot
            // order, and keeps the same collection object. Example: live [A,B,C] with snapshot
            // [B,A] becomes [B,A].
            sourceCollection.Clear();
            sourceCollection.InsertRange(0, childElements);

            // When Control is a sequencer control, ControlContainer must be a StoryboardEditor and
            // PPC a ChildElement, because both are hard casts. Otherwise the canvas editor is
            // refreshed, or skipped when no canvas editor is open.
            ISequencerControl sequencerControl = _undoRedoItem.Control as ISequencerControl;
            if (sequencerControl != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(sequencerControl, (ChildElement)_undoRedoItem.PPC);
            else
            {
              ActiveWindows.CanvasEditor?.Refresh();
              ActiveWindows.CanvasEditor?.UpdateElementProperty(((ChildElement)_undoRedoItem.PPC));
            }
            break;
          case DataChangeTypes.InteractionEdited:
            // ChangedData is the child collection and OriginalData the element whose values are
            // copied. The target is the element in the collection with the same ID; it is updated
            // in place rather than replaced.
            ChildElementCollection editedChildElements = _undoRedoItem.ChangedData as ChildElementCollection;
            ChildElement changedElement = _undoRedoItem.OriginalData as ChildElement;
            ChildElement element = editedChildElements.Where(x => x.ID == changedElement.ID).FirstOrDefault();
            if (element != null)
            {
              element.Name = changedElement.Name;
              // Clearing before copying drops properties the stored element lacks. Example: a
              // target with {a,b} restored from a stored element with {a} ends up holding only a.
              element.Clear();
              foreach (string name in changedElement.PropertyNames)
              {
                // The new object() fallback is only returned if a listed name cannot be read back.
                element.SetValue(name, changedElement.GetValue(name, new object()));
              }
            }

            // If no ID matched, element is null and UpdateControl is still called with null.
            ISequencerControl sequencerControl2 = _undoRedoItem.Control as ISequencerControl;
            if (sequencerControl2 != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(sequencerControl2, element);

            break;
          case DataChangeTypes.MediaSourceChange:
            // The stored AssetData is pushed straight to the control, which must be an
            // IMediaSequencerControl. A payload that is not AssetData is a no-op.
            AssetData mediaSource = _undoRedoItem.OriginalData as AssetData;
            if (mediaSource != null)
            {
              ((IMediaSequencerControl)_undoRedoItem.Control).UpdateSource(mediaSource);
            }
            break;
          case DataChangeTypes.ResponseFeedbackPropertiesChange:
            // The value is written into PPC under PropertyName. The panel refresh then requires
            // ControlContainer to be a RemediationAndFeedbackPanel.
            _undoRedoItem.PPC.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.OriginalData);
            ((RemediationAndFeedbackPanel)_undoRedoItem.ControlContainer).UpdateProperty(_undoRedoItem.PropertyName);
            break;
          case DataChangeTypes.CommonPropertiesChange:
            // Classification is stored on the storyboard itself, not in PPC.
            if (_undoRedoItem.PropertyName.ToLower() == "classification")
            {
              _undoRedoItem.Storyboard.Classification = _undoRedoItem.OriginalData.ToString();
            }
            else if (_undoRedoItem.PropertyName.ToLower() == "autoadvancewhen")
            {
              // The flag is stored as a string. True becomes "complete;", while false or a
              // non-bool payload becomes an empty string. Example: OriginalData true stores
              // "complete;".
              _undoRedoItem.PPC.SetString( "AutoAdvanceWhen",
                  _undoRedoItem.OriginalData is bool b ? (b ? "complete;" : string.Empty) : string.Empty);
            }
            else
            {
              _undoRedoItem.PPC.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.OriginalData);
            }

            ((CommonPropertiesPanel)_undoRedoItem.ControlContainer).UpdateProperty(_undoRedoItem.PropertyName);
            break;
          case DataChangeTypes.AssetChangeDescription:
          case DataChangeTypes.AssetChangeSource:
          case DataChangeTypes.AssetChangeFilename:
          case DataChangeTypes.AssetChangeCaptions:
          case DataChangeTypes.AssetChangeAutoplay:
          case DataChangeTypes.AssetChangeLoop:
          case DataChangeTypes.AssetWidthHeightChange:
            // Read-modify-write: fetch the current asset under PropertyName (an empty AssetData if
            // none exists), copy only the field this change type covers, then write it back.
            // Example: for AssetChangeLoop only MediaOptions.Loop is copied, and the current
            // Description and Source stay as they are.
            AssetData asset = _undoRedoItem.PPC.GetAsset(_undoRedoItem.PropertyName, new AssetData(string.Empty, string.Empty));
            switch (changeType)
            {
              case DataChangeTypes.AssetChangeDescription:
                asset.Description = ((AssetData)_undoRedoItem.OriginalData).Description;
                break;
              case DataChangeTypes.AssetChangeFilename:
                asset.Filename = ((AssetData)_undoRedoItem.OriginalData).Filename;
                break;
              case DataChangeTypes.AssetChangeSource:
                asset.Source = ((AssetData)_undoRedoItem.OriginalData).Source;
                break;
              case DataChangeTypes.AssetChangeCaptions:
                asset.MediaOptions.CaptionsFile = ((AssetData)_undoRedoItem.OriginalData).MediaOptions.CaptionsFile;
                break;
              case DataChangeTypes.AssetChangeAutoplay:
                asset.MediaOptions.AutoPlay = ((AssetData)_undoRedoItem.OriginalData).MediaOptions.AutoPlay;
                break;
              case DataChangeTypes.AssetChangeLoop:
                asset.MediaOptions.Loop = ((AssetData)_undoRedoItem.OriginalData).MediaOptions.Loop;
                break;
              case DataChangeTypes.AssetWidthHeightChange:
                asset.MediaOptions.Width = ((AssetData)_undoRedoItem.OriginalData).MediaOptions.Width;
                asset.MediaOptions.Height = ((AssetData)_undoRedoItem.OriginalData).MediaOptions.Height;
                break;
              case DataChangeTypes.AssetChangeStart:
                break;
              case DataChangeTypes.AssetChangeEnd:
                break;
              default:
                break;
            }
            _undoRedoItem.PPC.SetValue(_undoRedoItem.PropertyName, asset);

            // Refresh order: first the layout control through the StoryboardEditor container, then
            // the parent sequencer's list entry when PPC is a ChildElement.
            ILayoutControl layoutControl = _undoRedoItem.Control as ILayoutControl;
            if (layoutControl != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(layoutControl, _undoRedoItem.PPC as ChildElement);
 
            if (_undoRedoItem.ParentSequencer != null && _undoRedoItem.PPC is ChildElement)
            {
              _undoRedoItem.ParentSequencer.UpdateItem(_undoRedoItem.PPC as ChildElement);
            }

            break;
          case DataChangeTypes.AssetChangeStart:
          case DataChangeTypes.AssetChangeEnd:
            // Same read-modify-write as the asset cases, but on LocationData: only StartPoint or
            // only EndPoint is copied.
            LocationData location = _undoRedoItem.PPC.GetLocation(_undoRedoItem.PropertyName, new LocationData(string.Empty, string.Empty, string.Empty));
            switch (changeType)
            {
              case DataChangeTypes.AssetChangeStart:
                location.StartPoint = ((LocationData)_undoRedoItem.OriginalData).StartPoint;
                break;
              case DataChangeTypes.AssetChangeEnd:
                location.EndPoint = ((LocationData)_undoRedoItem.OriginalData).EndPoint;
                break;
              default:
                break;
            }
            _undoRedoItem.PPC.SetValue(_undoRedoItem.PropertyName, location);

            ILayoutControl layoutControl2 = _undoRedoItem.Control as ILayoutControl;
            if (layoutControl2 != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(layoutControl2, _undoRedoItem.PPC as ChildElement);

            if (_undoRedoItem.ParentSequencer != null && _undoRedoItem.PPC is ChildElement)
            {
              _undoRedoItem.ParentSequencer.UpdateItem(_undoRedoItem.PPC as ChildElement);
            }

            break;
          case DataChangeTypes.InteractionResponseIndex:
            // Only the integer "position" is copied from the stored element, and 0 is used when it
            // has none. PPC must be a ChildElement, because r is dereferenced at once.
            ChildElement r = _undoRedoItem.PPC as ChildElement;
            r.SetInt("position", ((ChildElement)_undoRedoItem.OriginalData).GetInt("position", 0));

            ISequencerControl sequencerControl3 = _undoRedoItem.Control as ISequencerControl;
            if (sequencerControl3 != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(sequencerControl3, r);

            if (_undoRedoItem.ParentSequencer != null && _undoRedoItem.PPC is ChildElement)
            {
              _undoRedoItem.ParentSequencer.UpdateItem(_undoRedoItem.PPC as ChildElement);
            }

            break;
          case DataChangeTypes.InteractionCommandProperties:
            // Routed through SetCommandProperty so that an empty value removes the key instead of
            // storing an empty string.
            SetCommandProperty(_undoRedoItem.PPC, _undoRedoItem.PropertyName, _undoRedoItem.OriginalData);

            ILayoutControl layoutControl3 = _undoRedoItem.Control as ILayoutControl;
            if (layoutControl3 != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(layoutControl3, _undoRedoItem.PPC as ChildElement);

            if (_undoRedoItem.ParentSequencer != null)
            {
              var je = _undoRedoItem.PPC as Impression.Persistence.ChildElement;
              if (je != null)
                _undoRedoItem.ParentSequencer.UpdateItem(je);
            }

            break;
          case DataChangeTypes.ElementPropertyChange:
            ChildElement ce = _undoRedoItem.PPC as ChildElement;
            // The exact held instance is tried first. "elementname" maps to the element's Name
            // rather than to its property bag.
            if (_undoRedoItem.Storyboard.Children.Contains(ce))
            {
              if (_undoRedoItem.PropertyName.ToLower() == "elementname")
                ce.Name = _undoRedoItem.OriginalData as string;
              else
                ce.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.OriginalData);
            }
            else
            {
              // Elements can be swapped for clones, as the Z-order case does, so the held
              // reference may no longer be in Children. Matching on ID covers that, and every
              // child with the ID is updated.
              foreach (ChildElement child in _undoRedoItem.Storyboard.Children)
              {
                if (child.ID == ce.ID)
                {
                  child.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.OriginalData);
                }
              }
            }

            // The canvas editor is updated with the held reference, even when the write went to an
            // ID match.
            ActiveWindows.CanvasEditor?.UpdateElement(ce);
            break;
          case DataChangeTypes.CanvasElementsChange:
            // The payload is a list of CanvasElementChange; OriginalData is used when present,
            // else ChangedData. Passing false applies each change's ChangedDimensions.
            if (!ApplyCanvasElementChanges(_undoRedoItem.OriginalData ?? _undoRedoItem.ChangedData, false))
              return FailRedo("The saved canvas changes or their storyboard are unavailable.");
            break;
          case DataChangeTypes.CanvasElementAdded:
            // A clone is appended to the end of SourceCollection, so each redo adds a new object
            // and the stored element stays untouched. Undo finds that clone again by ID.
            _undoRedoItem.SourceCollection.Add((ChildElement)((ChildElement)_undoRedoItem.OriginalData).Clone());
            ActiveWindows.CanvasEditor?.Refresh();
            break;
          case DataChangeTypes.CanvasElementRemove:
            // The element is removed from the storyboard's children, so a storyboard is required.
            if (_undoRedoItem.Storyboard == null) return FailRedo("The saved change has no storyboard to update.");
            ChildElementCollection targetChildren = _undoRedoItem.Storyboard.Children;
            ChildElement olde = _undoRedoItem.OriginalData as ChildElement;
            // Removal tries the held instance first, then the first child with the same ID.
            if (targetChildren.Contains(olde))
            {
              targetChildren.Remove(olde);
              ActiveWindows.CanvasEditor?.Refresh();
            }
            else
            {
              foreach (ChildElement el in targetChildren)
              {
                if (el.ID == olde.ID)
                {
                  targetChildren.Remove(el);
                  ActiveWindows.CanvasEditor?.Refresh();
                  // Stop after the first removal so that only one element goes and the loop does
                  // not go on enumerating a collection it has just changed.
                  break;
                }
              }
            }
            break;
          case DataChangeTypes.CanvasElementPropertyChange:
            // OriginalData is a nested property collection keyed in the element by its Name. The
            // existing entry is removed and the stored collection is set in its place. A null PPC
            // makes this a no-op that succeeds.
            if (_undoRedoItem.PPC != null)
            {
              ChildElement cpe = _undoRedoItem.PPC as ChildElement;
              PersistedPropertiesCollection po = (PersistedPropertiesCollection)_undoRedoItem.OriginalData;
              if (_undoRedoItem.Storyboard.Children.Contains(cpe))
              {
                if (cpe.Contains(po.Name))
                  cpe.Remove(po.Name);
                cpe.SetPPC(po.Name, po);
                ActiveWindows.CanvasEditor?.UpdateElementProperty(cpe);
              }
              else
              {
                // ID fallback for when the held element is no longer the instance in Children;
                // each matching child gets the nested collection.
                foreach (ChildElement child in _undoRedoItem.Storyboard.Children)
                {
                  if (child.ID == cpe.ID)
                  {
                    if (child.Contains(po.Name))
                      child.Remove(po.Name);
                    child.SetPPC(po.Name, po);
                    ActiveWindows.CanvasEditor?.UpdateElementProperty(child);
                  }
                }
              }
            }

            break;
          case DataChangeTypes.CanvasElementZChange:
            if (_undoRedoItem.Storyboard == null) return FailRedo("The saved change has no storyboard to update.");
            // A clone of the stored element takes the place of the child with the same ID, at the
            // same index. Inserting at p pushes the old child to p+1, and removing it leaves the
            // clone at p. Example: [X,Y,Z] becomes [X,Y',Y,Z], then [X,Y',Z].
            ChildElement cr = ((ChildElement)_undoRedoItem.OriginalData).Clone() as ChildElement;
            for (int p = 0; p < _undoRedoItem.Storyboard.Children.Length; p++)
            {
              ChildElement ciz = _undoRedoItem.Storyboard.Children[p];
              if (ciz.ID == cr.ID)
              {
                // The break matters because the collection has just changed. With no match nothing
                // is inserted, but the editor is still updated with the clone.
                _undoRedoItem.Storyboard.Children.Insert(p, cr);
                _undoRedoItem.Storyboard.Children.Remove(ciz);
                break;
              }
            }

            ActiveWindows.CanvasEditor?.UpdateElementProperty(cr);

            break;
          case DataChangeTypes.InteractionPackageMediaChange:
          case DataChangeTypes.InteractionPackageResetChange:
          case DataChangeTypes.InteractionPackageTemplateChange:
          case DataChangeTypes.InteractionPackageFeedbackTemplateChange:
            // Package read-modify-write: only FolderName and Asset are copied from the stored
            // package into the current one, which is then saved back under PropertyName.
            PackageData packageData = _undoRedoItem.PPC.GetPackage(_undoRedoItem.PropertyName, new PackageData(string.Empty));
            packageData.FolderName = ((PackageData)_undoRedoItem.OriginalData).FolderName;
            packageData.Asset = ((PackageData)_undoRedoItem.OriginalData).Asset;
            _undoRedoItem.PPC.SetPackage(_undoRedoItem.PropertyName, packageData);
            ILayoutControl layoutControl5 = _undoRedoItem.Control as ILayoutControl;
            if (layoutControl5 != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(layoutControl5, _undoRedoItem.PPC as ChildElement);

            if (_undoRedoItem.ParentSequencer != null && _undoRedoItem.PPC is ChildElement)
            {
              _undoRedoItem.ParentSequencer.UpdateItem(_undoRedoItem.PPC as ChildElement);
            }
            break;
          case DataChangeTypes.StoryboardPropertiesChange:
            // Only title and identifier are written here; any other name only triggers the
            // refreshes below. ControlContainer must be an UpdateControls that holds both the
            // storyboard editor and the map controller.
            if (_undoRedoItem.PropertyName.ToLower() == "title")
            {
              _undoRedoItem.Storyboard.Title = _undoRedoItem.OriginalData.ToString();
            }
            else if (_undoRedoItem.PropertyName.ToLower() == "identifier")
            {
              _undoRedoItem.Storyboard.Identifier = _undoRedoItem.OriginalData.ToString();
            }

            StoryboardEditor storyboardEditor2 = ((UpdateControls)_undoRedoItem.ControlContainer).StoryboardEditor;
            LessonMapController mapController = ((UpdateControls)_undoRedoItem.ControlContainer).LessonMapController;
            storyboardEditor2.UpdateStoryboardProperty(_undoRedoItem.PropertyName);
            mapController.UpdateStoryboard();
            break;
          default:
            // Generic property write. Storyboard is dereferenced first, so it must be set even for
            // lesson-level changes; if it is null, the call throws and is reported as a failure.
            // Both branches write the same key, the first through Storyboard.Properties when PPC
            // is that collection.
            if (_undoRedoItem.Storyboard.Properties == _undoRedoItem.PPC)
            {
              _undoRedoItem.Storyboard.Properties.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.OriginalData);
            }
            else
            {
              _undoRedoItem.PPC.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.OriginalData);
            }
            // The refresh target is chosen by type: a layout control in a StoryboardEditor, else
            // the canvas editor, else the lesson properties view.
            ILayoutControl control = _undoRedoItem.Control as ILayoutControl;
            if (control != null)
            {
              StoryboardEditor storyboardEditor = _undoRedoItem.ControlContainer as StoryboardEditor;
              if (storyboardEditor != null)
                storyboardEditor.UpdateControl(control, _undoRedoItem.PPC as ChildElement);
            }
            else if (_undoRedoItem.ControlContainer is CanvasEditor)
            {
              ActiveWindows.CanvasEditor?.Refresh();
            }
            else if (_undoRedoItem.ControlContainer is LessonProperties)
            {
              // For the lesson properties container the value is also written into the open
              // lesson's properties, which requires an open lesson.
              if (StateData.Lesson == null)
                return FailRedo("The lesson is no longer open.");
              StateData.Lesson.Properties.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.OriginalData);
              ActiveWindows.LessonPropertiesEditor?.Refresh();
            }

            // The parent sequencer entry is refreshed only when PPC is a ChildElement.
            if (_undoRedoItem.ParentSequencer != null)
            {
              ChildElement pe = _undoRedoItem.PPC as ChildElement;
              if (pe != null)
                _undoRedoItem.ParentSequencer.UpdateItem(pe);
            }
            break;
        }
      }
      catch (Exception e)
      {
        // The exception message becomes the reason, and the full exception text is logged; Do then
        // adds its summary line.
        FailureReason = e.Message;
        TraceRedo("UndoRedo redo exception: " + e);
        return false;
      }

      // Reached by every branch that did not return early, including those that found nothing to
      // change.
      return true;
    }

    /// <summary>
    /// Converts the value to text and removes the key when that text is empty. Example: null or an
    /// empty string removes propertyName; 3 stores "3". A null collection or an empty name makes
    /// this a no-op.
    /// </summary>
    private static void SetCommandProperty(PersistedPropertiesCollection properties, string propertyName, object value)
    {
      if (properties == null || string.IsNullOrEmpty(propertyName)) return;
      string text = value?.ToString() ?? string.Empty;
      if (string.IsNullOrEmpty(text)) properties.Remove(propertyName); else properties.SetString(propertyName, text);
    }

    /// <summary>
    /// Writes ChangedData into the target the item names, using the same branch structure as
    /// DoCore. FailureReason is never set here. Some branches return false with no message (no open
    /// lesson, missing collections), and exceptions are shown in a message box.
    /// </summary>
    public virtual bool Undo()
    {
      DataChangeTypes changeType = _undoRedoItem.ChangeType;
      try
      {
        switch (changeType)
        {
          case DataChangeTypes.NoteWhenChanged:
            // Unlike the redo branch, a null storyboard skips the property write here, leaving
            // only the editor refresh.
            if (_undoRedoItem.Storyboard != null)
            {
              switch (_undoRedoItem.PropertyName.ToLower())
              {
                case "title":
                  _undoRedoItem.Storyboard.Title = _undoRedoItem.ChangedData.ToString();
                  break;
                case "identifier":
                  _undoRedoItem.Storyboard.Identifier = _undoRedoItem.ChangedData.ToString();
                  break;
                default:
                  if (StateData.Lesson == null) return false;
                  Storyboard storedStoryboard = _undoRedoItem.ChangedData as Storyboard;
                  if (storedStoryboard != null && StateData.Lesson.Storyboards.Contains(storedStoryboard.SBID))
                  {
                    StateData.Lesson.Storyboards.Remove(storedStoryboard.SBID);
                    StateData.Lesson.Storyboards.Add(storedStoryboard);
                    StateData.Storyboard = storedStoryboard;
                  }
                  break;
              }
            }

            ((StoryboardEditor)_undoRedoItem.ControlContainer)?.UpdateStoryboardProperty(_undoRedoItem.PropertyName);
            break;
          case DataChangeTypes.LessonChange:
          case DataChangeTypes.LessonPropertiesChange:
            // ChangedData must be a Lesson; a clone of it becomes the open lesson.
            Lesson lesson = _undoRedoItem.ChangedData as Lesson;
            if (lesson != null)
              StateData.Lesson = (Lesson)lesson.Clone();
            break;
          case DataChangeTypes.MapAddedOrRemoved:
          case DataChangeTypes.MapChanged:
          case DataChangeTypes.StoryboardMoveNextPrevious:
          case DataChangeTypes.StoryboardAdded:
          case DataChangeTypes.MapAdded:
          case DataChangeTypes.MapRemoved:
          case DataChangeTypes.MapProperties:
            // Returns false with no message when no lesson is open.
            if (StateData.Lesson == null) return false;
            LessonMapController lessonMapController = _undoRedoItem.ControlContainer as LessonMapController;
            if (lessonMapController != null)
            {
              StateData.Lesson.Maps = (LessonMapCollection)_undoRedoItem.ChangedData;
            
              // For StoryboardAdded, selection moves to the next, else previous, neighbour in the
              // OriginalData maps. Otherwise it takes the first non-null of: the item's storyboard
              // SBID, the current storyboard SBID, the existing LastSelected, or the first
              // storyboard of the default map.
              if (changeType == DataChangeTypes.StoryboardAdded)
              {
                if (_undoRedoItem.Storyboard != null)
                {
                  foreach (LessonMap map in (LessonMapCollection)_undoRedoItem.OriginalData)
                  {
                    if (map.Contains(_undoRedoItem.Storyboard.SBID))
                    {
                      if (map.NextLinearOf(_undoRedoItem.Storyboard) != null)
                        Properties.Settings.Default.LastSelected = map.NextLinearOf(_undoRedoItem.Storyboard);
                      else if (map.PreviousLinearOf(_undoRedoItem.Storyboard) != null)
                        Properties.Settings.Default.LastSelected = map.PreviousLinearOf(_undoRedoItem.Storyboard);
                    }
                  }
                }
              }
              else
                Properties.Settings.Default.LastSelected = _undoRedoItem.Storyboard?.SBID ?? StateData.Storyboard?.SBID ?? Properties.Settings.Default.LastSelected ?? StateData.Lesson.Maps.DefaultMap.FirstStoryboard(StateData.Lesson.Storyboards)?.SBID;

              StateData.Lesson = StateData.Lesson;
              // The map view is rebuilt from the collection just assigned.
              lessonMapController.RefreshMap((LessonMapCollection)_undoRedoItem.ChangedData);
            }
            break;
          case DataChangeTypes.StoryboardDeleted:
            // Restores the storyboards removed by the delete; this needs an open lesson.
            foreach (Storyboard sb in (StoryboardCollection)_undoRedoItem.ChangedData)
            {
              if (sb != null) StateData.Lesson.Storyboards.Add(sb);
            }
            break;
          case DataChangeTypes.StoryboardImported:
            // Each imported storyboard is taken out of every map that contains it. The storyboards
            // themselves remain in the lesson's Storyboards collection.
            foreach (Storyboard sb in (StoryboardCollection)_undoRedoItem.ChangedData)
            {
              if (sb != null)
              {
                foreach (LessonMap lm in StateData.Lesson.Maps)
                {
                  if (lm.Contains(sb))
                  {
                    lm.Remove(sb, false);
                  }
                }
              }
            }
            break;
          case DataChangeTypes.InteractionAdd:
          case DataChangeTypes.InteractionDelete:
          case DataChangeTypes.InteractionMoveUp:
          case DataChangeTypes.ChildElementMoved:
            // Same in-place snapshot replacement as in DoCore, using ChangedData; a missing
            // snapshot or live list returns false with no message.
            ChildElementCollection childElements = _undoRedoItem.ChangedData as ChildElementCollection;
            if (childElements == null) return false;
            var sourceCollection = _undoRedoItem.SourceCollection;
            if (sourceCollection == null) return false;
            sourceCollection.Clear();
            sourceCollection.InsertRange(0, childElements);

            ISequencerControl sequencerControl = _undoRedoItem.Control as ISequencerControl;
            if (sequencerControl != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(sequencerControl, (ChildElement)_undoRedoItem.PPC);
            else
            {
              ActiveWindows.CanvasEditor?.Refresh();
              ActiveWindows.CanvasEditor?.UpdateElementProperty(((ChildElement)_undoRedoItem.PPC));
            }
            break;
          case DataChangeTypes.InteractionEdited:
            // The values come from PPC, and the target is the element in ChangedData with the same
            // ID. It is cleared and refilled so that only PPC's properties remain.
            ChildElementCollection childElementsBeforeEditing = _undoRedoItem.ChangedData as ChildElementCollection;
            ChildElement changedElementBeforeEditing = _undoRedoItem.PPC as ChildElement;
            ChildElement elementBeforeEditing = childElementsBeforeEditing.Where(x => x.ID == changedElementBeforeEditing.ID).FirstOrDefault();
            if (elementBeforeEditing != null)
            {
              elementBeforeEditing.Name = changedElementBeforeEditing.Name;
              elementBeforeEditing.Clear();
              foreach (string name in changedElementBeforeEditing.PropertyNames)
              {
                elementBeforeEditing.SetValue(name, changedElementBeforeEditing.GetValue(name, new object()));
              }
            }

            ISequencerControl sequencerControl2 = _undoRedoItem.Control as ISequencerControl;
            if (sequencerControl2 != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(sequencerControl2, elementBeforeEditing);

            break;
          case DataChangeTypes.MediaSourceChange:
            // A payload that is not AssetData is a no-op; otherwise Control must be an
            // IMediaSequencerControl.
            AssetData mediaSource = _undoRedoItem.ChangedData as AssetData;
            if (mediaSource != null)
            {
              ((IMediaSequencerControl)_undoRedoItem.Control).UpdateSource(mediaSource);
            }
            break;
          case DataChangeTypes.ResponseFeedbackPropertiesChange:
            // Mirrors the redo branch, using ChangedData.
            _undoRedoItem.PPC.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.ChangedData);
            ((RemediationAndFeedbackPanel)_undoRedoItem.ControlContainer).UpdateProperty(_undoRedoItem.PropertyName);
            break;
          case DataChangeTypes.CommonPropertiesChange:
            // Same dispatch as redo: classification goes to the storyboard, the auto-advance flag
            // goes in as a string, and any other name is written into PPC.
            if (_undoRedoItem.PropertyName.ToLower() == "classification")
            {
              _undoRedoItem.Storyboard.Classification = _undoRedoItem.ChangedData.ToString();
            }
            else if (_undoRedoItem.PropertyName.ToLower() == "autoadvancewhen")
            {
              _undoRedoItem.PPC.SetString( "AutoAdvanceWhen",
                  _undoRedoItem.ChangedData is bool b ? (b ? "complete;" : string.Empty) : string.Empty);
            }
            else
            {
              _undoRedoItem.PPC.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.ChangedData);
            }

            ((CommonPropertiesPanel)_undoRedoItem.ControlContainer).UpdateProperty(_undoRedoItem.PropertyName);
            break;
          case DataChangeTypes.AssetChangeDescription:
          case DataChangeTypes.AssetChangeSource:
          case DataChangeTypes.AssetChangeFilename:
          case DataChangeTypes.AssetChangeAutoplay:
          case DataChangeTypes.AssetChangeLoop:
          case DataChangeTypes.AssetChangeCaptions:
          case DataChangeTypes.AssetWidthHeightChange:
            // Same single-field read-modify-write as redo, with fields taken from ChangedData; the
            // other asset fields keep their current values.
            AssetData asset = _undoRedoItem.PPC.GetAsset(_undoRedoItem.PropertyName, new AssetData(string.Empty, string.Empty));
            switch (changeType)
            {
              case DataChangeTypes.AssetChangeDescription:
                asset.Description = ((AssetData)_undoRedoItem.ChangedData).Description;
                break;
              case DataChangeTypes.AssetChangeFilename:
                asset.Filename = ((AssetData)_undoRedoItem.ChangedData).Filename;
                break;
              case DataChangeTypes.AssetChangeSource:
                asset.Source = ((AssetData)_undoRedoItem.ChangedData).Source;
                break;
              case DataChangeTypes.AssetChangeCaptions:
                asset.MediaOptions.CaptionsFile = ((AssetData)_undoRedoItem.ChangedData).MediaOptions.CaptionsFile;
                break;
              case DataChangeTypes.AssetChangeAutoplay:
                asset.MediaOptions.AutoPlay = ((AssetData)_undoRedoItem.ChangedData).MediaOptions.AutoPlay;
                break;
              case DataChangeTypes.AssetChangeLoop:
                asset.MediaOptions.Loop = ((AssetData)_undoRedoItem.ChangedData).MediaOptions.Loop;
                break;
              case DataChangeTypes.AssetWidthHeightChange:
                asset.MediaOptions.Width = ((AssetData)_undoRedoItem.ChangedData).MediaOptions.Width;
                asset.MediaOptions.Height = ((AssetData)_undoRedoItem.ChangedData).MediaOptions.Height;
                break;
              case DataChangeTypes.AssetChangeStart:
                break;
              case DataChangeTypes.AssetChangeEnd:
                break;
              default:
                break;
            }
            _undoRedoItem.PPC.SetValue(_undoRedoItem.PropertyName, asset);

            ILayoutControl layoutControl = _undoRedoItem.Control as ILayoutControl;
            if (layoutControl != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(layoutControl, _undoRedoItem.PPC as ChildElement);

            if (_undoRedoItem.ParentSequencer != null && _undoRedoItem.PPC is ChildElement)
            {
              _undoRedoItem.ParentSequencer.UpdateItem(_undoRedoItem.PPC as ChildElement);
            }

            break;
          case DataChangeTypes.AssetChangeStart:
          case DataChangeTypes.AssetChangeEnd:
            // Only StartPoint or only EndPoint is copied from ChangedData.
            LocationData location = _undoRedoItem.PPC.GetLocation(_undoRedoItem.PropertyName, new LocationData(string.Empty, string.Empty, string.Empty));
            switch (changeType)
            {
              case DataChangeTypes.AssetChangeStart:
                location.StartPoint = ((LocationData)_undoRedoItem.ChangedData).StartPoint;
                break;
              case DataChangeTypes.AssetChangeEnd:
                location.EndPoint = ((LocationData)_undoRedoItem.ChangedData).EndPoint;
                break;
              default:
                break;
            }
            _undoRedoItem.PPC.SetValue(_undoRedoItem.PropertyName, location);

            ILayoutControl layoutControl2 = _undoRedoItem.Control as ILayoutControl;
            if (layoutControl2 != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(layoutControl2, _undoRedoItem.PPC as ChildElement);

            if (_undoRedoItem.ParentSequencer != null && _undoRedoItem.PPC is ChildElement)
            {
              _undoRedoItem.ParentSequencer.UpdateItem(_undoRedoItem.PPC as ChildElement);
            }

            break;
          case DataChangeTypes.InteractionResponseIndex:
            ChildElement r = _undoRedoItem.PPC as ChildElement;
            // Restores only "position", defaulting to 0.
            r.SetInt("position", ((ChildElement)_undoRedoItem.ChangedData).GetInt("position", 0));

            ISequencerControl sequencerControl3 = _undoRedoItem.Control as ISequencerControl;
            if (sequencerControl3 != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(sequencerControl3, r);

            if (_undoRedoItem.ParentSequencer != null && _undoRedoItem.PPC is ChildElement)
            {
              _undoRedoItem.ParentSequencer.UpdateItem(_undoRedoItem.PPC as ChildElement);
            }

            break;
          case DataChangeTypes.InteractionCommandProperties:
            // An empty ChangedData removes the command property.
            SetCommandProperty(_undoRedoItem.PPC, _undoRedoItem.PropertyName, _undoRedoItem.ChangedData);

            ILayoutControl layoutControl3 = _undoRedoItem.Control as ILayoutControl;
            if (layoutControl3 != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(layoutControl3, _undoRedoItem.PPC as ChildElement);

            if (_undoRedoItem.ParentSequencer != null)
            {
              var jt = _undoRedoItem.PPC as Impression.Persistence.ChildElement;
              if (jt != null)
                _undoRedoItem.ParentSequencer.UpdateItem(jt);
            }

            break;
          case DataChangeTypes.ElementPropertyChange:
            ChildElement ce = _undoRedoItem.PPC as ChildElement;
            // The held instance is tried first, then children with the same ID.
            if (_undoRedoItem.Storyboard.Children.Contains(ce))
            {
              if (_undoRedoItem.PropertyName.ToLower() == "elementname")
                ce.Name = _undoRedoItem.ChangedData as string;
              else
                ce.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.ChangedData);
            }
            else
            {
              foreach (ChildElement element in _undoRedoItem.Storyboard.Children)
              {
                if (element.ID == ce.ID)
                {
                  element.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.ChangedData);
                }
              }
            }

            ActiveWindows.CanvasEditor?.UpdateElement(ce);
            break;
          case DataChangeTypes.CanvasElementsChange:
            // ChangedData is preferred here, and true applies each change's OriginalDimensions.
            // Example: a change with OriginalDimensions r1 and ChangedDimensions r2 sets r1 on
            // undo and r2 on redo.
            if (!ApplyCanvasElementChanges(_undoRedoItem.ChangedData ?? _undoRedoItem.OriginalData, true))
              return false;
            break;
          case DataChangeTypes.CanvasElementAdded:
            // Removes the added element by instance or, failing that, the first child with the
            // same ID, which finds the clone that redo appended. A null OriginalData skips removal
            // and only refreshes.
            ChildElementCollection ccc1 = _undoRedoItem.SourceCollection;
            ChildElement cc1 = _undoRedoItem.OriginalData as ChildElement;
            if (cc1 != null)
            {
              if (ccc1.Contains(cc1))
              {
                ccc1.Remove(cc1);
              }
              else
              {
                foreach (ChildElement el in ccc1)
                {
                  if (el.ID == cc1.ID)
                  {
                    ccc1.Remove(el);
                    break;
                  }
                }
              }
            }

            ActiveWindows.CanvasEditor?.Refresh();
            break;
          case DataChangeTypes.CanvasElementRemove:
            if (_undoRedoItem.Storyboard == null) return false;
            // The insert index is the position of the matching ID within SourceCollection.
            // Example: a match at the third item gives a = 2, so the element is inserted at index
            // 2 of Children. With no match nothing is restored and the result is still true.
            ChildElementCollection ccc2 = _undoRedoItem.SourceCollection;
            ChildElement cc = _undoRedoItem.OriginalData as ChildElement;
            int a = 0;
            foreach (ChildElement el in ccc2)
            {
              if (el.ID == cc.ID)
              {
                // Breaking right after the insert stops the iteration, which matters if
                // SourceCollection is the same object as Children.
                _undoRedoItem.Storyboard.Children.Insert(a, cc);
                ActiveWindows.CanvasEditor?.Refresh();
                break;
              }
              a++;
            }
            break;
          case DataChangeTypes.CanvasElementPropertyChange:
            if (_undoRedoItem.PPC != null)
            {
              ChildElement cpe = _undoRedoItem.PPC as ChildElement;
              PersistedPropertiesCollection po = (PersistedPropertiesCollection)_undoRedoItem.ChangedData;
              // Replaces the nested collection named po.Name with the one from ChangedData, on the
              // held instance or on the ID matches.
              if (_undoRedoItem.Storyboard.Children.Contains(cpe))
              {
                if (cpe.Contains(po.Name))
                  cpe.Remove(po.Name);
                cpe.SetPPC(po.Name, po);
                ActiveWindows.CanvasEditor?.UpdateElementProperty(cpe);
              }
              else
              {
                foreach (ChildElement element in _undoRedoItem.Storyboard.Children)
                {
                  if (element.ID == cpe.ID)
                  {
                    if (element.Contains(po.Name))
                      element.Remove(po.Name);
                    element.SetPPC(po.Name, po);
                    ActiveWindows.CanvasEditor?.UpdateElementProperty(element);
                  }
                }
              }
            }

            break;
          case DataChangeTypes.CanvasElementZChange:
            if (_undoRedoItem.Storyboard == null) return false;
            // Same clone-and-swap at the matching index as redo, from ChangedData.
            ChildElement cr = ((ChildElement)_undoRedoItem.ChangedData).Clone() as ChildElement;
            for (int i = 0; i < _undoRedoItem.Storyboard.Children.Length; i++)
            {
              ChildElement ciz = _undoRedoItem.Storyboard.Children[i];
              if (ciz.ID == cr.ID)
              {
                _undoRedoItem.Storyboard.Children.Insert(i, cr);
                _undoRedoItem.Storyboard.Children.Remove(ciz);
                break;
              }
            }

            ActiveWindows.CanvasEditor?.UpdateElementProperty(cr);

            break;
          case DataChangeTypes.InteractionPackageMediaChange:
          case DataChangeTypes.InteractionPackageResetChange:
          case DataChangeTypes.InteractionPackageTemplateChange:
          case DataChangeTypes.InteractionPackageFeedbackTemplateChange:
            // Only FolderName and Asset are taken from ChangedData.
            PackageData packageData = _undoRedoItem.PPC.GetPackage(_undoRedoItem.PropertyName, new PackageData(string.Empty));
            packageData.FolderName = ((PackageData)_undoRedoItem.ChangedData).FolderName;
            packageData.Asset = ((PackageData)_undoRedoItem.ChangedData).Asset;
            _undoRedoItem.PPC.SetPackage(_undoRedoItem.PropertyName, packageData);

            ILayoutControl layoutControl5 = _undoRedoItem.Control as ILayoutControl;
            if (layoutControl5 != null)
              ((StoryboardEditor)_undoRedoItem.ControlContainer).UpdateControl(layoutControl5, _undoRedoItem.PPC as ChildElement);

            if (_undoRedoItem.ParentSequencer != null && _undoRedoItem.PPC is ChildElement)
            {
              _undoRedoItem.ParentSequencer.UpdateItem(_undoRedoItem.PPC as ChildElement);
            }

            break;
          case DataChangeTypes.StoryboardPropertiesChange:
            if (_undoRedoItem.PropertyName.ToLower() == "title")
            {
              _undoRedoItem.Storyboard.Title = _undoRedoItem.ChangedData.ToString();
            }
            else if (_undoRedoItem.PropertyName.ToLower() == "identifier")
            {
              _undoRedoItem.Storyboard.Identifier = _undoRedoItem.ChangedData.ToString();
            }

            // Requires an UpdateControls container. Names other than title and identifier only
            // refresh.
            StoryboardEditor storyboardEditor2 = ((UpdateControls)_undoRedoItem.ControlContainer).StoryboardEditor;
            LessonMapController mapController = ((UpdateControls)_undoRedoItem.ControlContainer).LessonMapController;
            storyboardEditor2.UpdateStoryboardProperty(_undoRedoItem.PropertyName);
            mapController.UpdateStoryboard();
            break;
          default:
            // Generic property write from ChangedData; Storyboard must be set, because it is
            // dereferenced first.
            if (_undoRedoItem.Storyboard.Properties == _undoRedoItem.PPC)
            {
              _undoRedoItem.Storyboard.Properties.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.ChangedData);
            }
            else
            {
              _undoRedoItem.PPC.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.ChangedData);
            }
            ILayoutControl control = _undoRedoItem.Control as ILayoutControl;
            if (control != null)
            {
              StoryboardEditor storyboardEditor = _undoRedoItem.ControlContainer as StoryboardEditor;
              if (storyboardEditor != null)
                storyboardEditor.UpdateControl(control, _undoRedoItem.PPC as ChildElement);
            }
            else if (_undoRedoItem.ControlContainer is CanvasEditor)
            {
              ActiveWindows.CanvasEditor?.Refresh();
            }
            else if (_undoRedoItem.ControlContainer is LessonProperties)
            {
              // Lesson-level undo with no open lesson returns false with no message.
              if (StateData.Lesson == null) return false;
              StateData.Lesson.Properties.SetValue(_undoRedoItem.PropertyName, _undoRedoItem.ChangedData);
              ActiveWindows.LessonPropertiesEditor?.Refresh();
            }

            if (_undoRedoItem.ParentSequencer != null)
            {
              ChildElement pe = _undoRedoItem.PPC as ChildElement;
              if (pe != null)
                _undoRedoItem.ParentSequencer.UpdateItem(pe);
            }
            break;
        }
      }
      catch (Exception e)
      {
        // Exceptions are shown to the user rather than logged or stored in FailureReason.
        System.Windows.MessageBox.Show(string.Format("Error issuing undo command.\n\nError: {0}", e.Message), "Undo Error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
        return false;
      }

      return true;
    }

    /// <summary>
    /// Applies a batch of dimension changes to the storyboard's children and refreshes each updated
    /// element. The flag selects OriginalDimensions (true) or ChangedDimensions (false).
    /// </summary>
    private bool ApplyCanvasElementChanges(object payload, bool useOriginalDimensions)
    {
      // Without a storyboard and its children there is nothing to match against, so the call
      // returns false.
      if (_undoRedoItem?.Storyboard?.Children == null) return false;
      // Any enumerable of CanvasElementChange is accepted; a payload of another type returns
      // false.
      System.Collections.Generic.IEnumerable<CanvasElementChange> changes = payload as System.Collections.Generic.IEnumerable<CanvasElementChange>;
      if (changes == null)
        return false;
      foreach (var change in changes)
      {
        // Unusable entries are skipped so that the rest of the batch still applies.
        if (change == null || string.IsNullOrEmpty(change.ElementId))
          continue;

        // Only the first child with the ID is updated.
        var element = _undoRedoItem.Storyboard.Children.FirstOrDefault(ce => ce.ID == change.ElementId);
        if (element == null)
          continue;
        // The whole "Dimensions" rectangle is replaced, not individual coordinates.
        element.SetRectangle("Dimensions", useOriginalDimensions ? change.OriginalDimensions : change.ChangedDimensions);
        ActiveWindows.CanvasEditor?.UpdateElement(element);
      }

      // Returns true even when no entry matched. Example: with two changes where one ID is absent,
      // one element is updated and the result is true.
      return true;
    }
  }
}
