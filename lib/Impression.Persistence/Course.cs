using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace Impression.Persistence
{
    /// <summary>What the course map shows of a lesson or group: its id, title, identifier, kind and classification.</summary>
    public class LessonDescription
    {
        public string LessonID { get; set; }
        public string Title { get; set; }
        public string Identifier { get; set; }
        public LessonTypes LessonType { get; set; }
        public string Classification { get; set; }

        /// <summary>A new item with a new id.</summary>
        public LessonDescription(string title, string identifier, LessonTypes lessonType)
            : this(Guid.NewGuid().ToString(), title, identifier, lessonType, "") { }

        public LessonDescription(string lessonID, string title, string identifier, LessonTypes lessonType, string classification)
        {
            LessonID = lessonID ?? "";
            Title = title ?? "";
            Identifier = identifier ?? "";
            LessonType = lessonType;
            Classification = classification ?? "";
        }

        internal LessonDescription Clone() { return (LessonDescription)MemberwiseClone(); }
    }

    /// <summary>Lesson descriptions by lesson id (ignoring case), in the order added.</summary>
    public class LessonDescriptionCollection : IEnumerable<LessonDescription>
    {
        private readonly List<LessonDescription> _list = new List<LessonDescription>();

        public int Length { get { return _list.Count; } }

        /// <summary>The description of that id; null for an unknown or empty id.</summary>
        public LessonDescription this[string lessonID]
        {
            get { return string.IsNullOrEmpty(lessonID) ? null : _list.FirstOrDefault(d => string.Equals(d.LessonID, lessonID, StringComparison.OrdinalIgnoreCase)); }
        }

        public bool Contains(string lessonID) { return this[lessonID] != null; }

        /// <summary>Adds a description; one of an id already present replaces it.</summary>
        public void Add(LessonDescription description)
        {
            if (description == null) throw new ArgumentNullException(nameof(description));
            int i = _list.FindIndex(d => string.Equals(d.LessonID, description.LessonID, StringComparison.OrdinalIgnoreCase));
            if (i >= 0) _list[i] = description; else _list.Add(description);
        }

        public void Clear() { _list.Clear(); }

        public object Clone()
        {
            var copy = new LessonDescriptionCollection();
            foreach (var d in _list) copy._list.Add(d.Clone());
            return copy;
        }

        public IEnumerator<LessonDescription> GetEnumerator() { return _list.GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return _list.GetEnumerator(); }
    }

    /// <summary>The order and nesting of a course's lessons and groups, by lesson id.</summary>
    public class CourseMap : ItemMap
    {
        public CourseMap() : base("") { }

        public CourseMap(string name) : base(name) { }

        public object Clone()
        {
            var copy = new CourseMap(Name);
            CopyTreeInto(copy);
            return copy;
        }

        /// <summary>The first lesson id in linear order, or "".</summary>
        public string FirstLessonID() { return FirstID(); }

        /// <summary>The same ids with every item at the top level, in linear order.</summary>
        public CourseMap GetLinearMap()
        {
            var map = new CourseMap(Name);
            FlattenInto(map);
            return map;
        }

        /// <summary>The descriptions of the mapped items, in linear order.</summary>
        public LessonDescriptionCollection ToCollection(LessonDescriptionCollection descriptions)
        {
            var result = new LessonDescriptionCollection();
            foreach (var id in ToArray())
            {
                var d = descriptions[id];
                if (d != null) result.Add(d);
            }
            return result;
        }

        internal static CourseMap FromXml(XmlElement element)
        {
            var map = new CourseMap();
            if (element != null) map.ReadXml(element);
            return map;
        }
    }

    /// <summary>A course: title, identifier, classification, its lessons, its map and the project properties.</summary>
    public class CourseDescription
    {
        private LessonDescriptionCollection _lessons = new LessonDescriptionCollection();
        private CourseMap _map = new CourseMap();

        public string Title { get; set; }
        public string Identifier { get; set; }
        public string Classification { get; set; } = "";
        public LessonDescriptionCollection LessonDescriptions { get { return _lessons; } set { _lessons = value ?? new LessonDescriptionCollection(); } }
        public CourseMap Map { get { return _map; } set { _map = value ?? new CourseMap(); } }
        public PersistedPropertiesCollection ProjectProperties { get; set; }

        public CourseDescription(string title, string identifier)
        {
            Title = title ?? "";
            Identifier = identifier ?? "";
            ProjectProperties = new PersistedPropertiesCollection("properties");
        }
    }
}
