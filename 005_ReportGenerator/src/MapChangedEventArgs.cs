/*
 * Event data carrying a ChangeTypes value and a description, both set once by the constructor
 * because their setters are protected.
 */
using System;

namespace ReportGenerator
{
    public class MapChangedEventArgs : EventArgs
    {
        public ChangeTypes ChangeType { get; protected set; }
        public string Description { get; protected set; }

        public MapChangedEventArgs(ChangeTypes changeType, string description)
        {
            ChangeType = changeType;
            Description = description;
        }
    }
}
