using System;
using Impression.Persistence;

namespace Impression.Editors.MapEditors
{
    public delegate void SelectionChangedEventHandler(object sender, EventArgs e);
    public delegate void MapChangedEventHandler(object sender, MapChangedEventArgs e);
    public delegate void LessonDescriptionRequestEventHandler(object sender, LessonDescriptionRequestEventArgs e);
    public delegate void StoryboardRequestEventHandler(object sender, StoryboardRequestEventArgs e);
    public delegate void StoryboardDeleteRequestEventHandler(object sender, StoryboardDeleteRequestEventArgs e);
    public delegate void CheckedCourseMapCountChangedEventHandler(object sender, CheckedCourseMapCountChangedEventArgs e);
    public delegate void CheckedLessonMapCountChangedEventHandler(object sender, CheckedLessonMapCountChangedEventArgs e);

    /// <summary>A map was changed by the user: what kind of change, and its description for the history.</summary>
    public class MapChangedEventArgs : EventArgs
    {
        public MapChangedEventArgs(ChangeTypes changeType, string description)
        {
            ChangeType = changeType;
            Description = description;
        }

        public ChangeTypes ChangeType { get; }
        public string Description { get; }
    }

    /// <summary>
    /// The course map editor has no description for a lesson id; a handler supplies it.
    /// </summary>
    public class LessonDescriptionRequestEventArgs : EventArgs
    {
        public LessonDescriptionRequestEventArgs(string lessonID)
        {
            LessonID = lessonID;
        }

        public string LessonID { get; }
        public LessonDescription Description { get; set; }
    }

    /// <summary>
    /// A lesson map editor needs the storyboard of an id; a handler supplies it.
    /// </summary>
    public class StoryboardRequestEventArgs : EventArgs
    {
        public StoryboardRequestEventArgs(string sbid, Storyboard storyboard)
        {
            SBID = sbid;
            Storyboard = storyboard;
        }

        public string SBID { get; }
        public Storyboard Storyboard { get; set; }
    }

    /// <summary>
    /// A storyboard is about to be deleted from a map. A handler may cancel, or change the id or
    /// whether its children go with it (by default they move up into its place).
    /// </summary>
    public class StoryboardDeleteRequestEventArgs : EventArgs
    {
        public StoryboardDeleteRequestEventArgs(string sbid, bool hasChildren, int childCount)
        {
            SBID = sbid;
            HasChildren = hasChildren;
            ChildCount = childCount;
        }

        public string SBID { get; set; }
        public bool HasChildren { get; }
        public int ChildCount { get; }
        public bool DeleteChildren { get; set; }
        public bool Cancel { get; set; }
    }

    public class CheckedCourseMapCountChangedEventArgs : EventArgs
    {
        public CheckedCourseMapCountChangedEventArgs(int count)
        {
            Count = count;
        }

        /// <summary>Number of checked lessons and groups.</summary>
        public int Count { get; }
    }

    public class CheckedLessonMapCountChangedEventArgs : EventArgs
    {
        public CheckedLessonMapCountChangedEventArgs(int storyboardCount)
        {
            StoryboardCount = storyboardCount;
        }

        /// <summary>Number of checked storyboards over all maps.</summary>
        public int StoryboardCount { get; }
    }
}
