using System;
using System.ComponentModel;
using System.Windows.Controls;

namespace ReportGenerator
{
    // EventArgs for when the UI requests a new element and the report needs to provide the correct data
    public class ElementRequestEventArgs : EventArgs
    {
        /// <summary>
        /// ID can be set only by the constructor or a subclass, while handlers may overwrite
        /// Description.
        /// </summary>
        public string ID { get; protected set; }
        public string Description { get; set; }

        public ElementRequestEventArgs(string id, string description = "")
        {
            ID = id;
            Description = description;
        }
    }

    // EventArgs which also flags the request can be cancelled (delete requests)
    public class ElementDeleteRequestEventArgs : CancelEventArgs
    {
        public string ID { get; protected set; }
        public bool HasChildren { get; protected set; }
        public int ChildCount { get; protected set; }
        public bool DeleteChildren { get; set; }

        public ElementDeleteRequestEventArgs(string id, bool hasChildren, int childCount)
        {
            ID = id;
            HasChildren = hasChildren;
            ChildCount = childCount;
            // Deleting children is the default; a handler must clear this flag to keep them.
            DeleteChildren = true;
        }
    }
}
