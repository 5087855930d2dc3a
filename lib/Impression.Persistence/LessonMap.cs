using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Newtonsoft.Json.Linq;

namespace Impression.Persistence
{
    /// <summary>The order and nesting of a lesson's storyboards, by SBID.</summary>
    public class LessonMap : ItemMap
    {
        public LessonMap() : base("") { }

        public LessonMap(string name) : base(name) { }

        protected override string JsonIdKey { get { return "sbid"; } }

        public object Clone()
        {
            var copy = new LessonMap(Name);
            CopyTreeInto(copy);
            return copy;
        }

        public void Append(Storyboard storyboard) { Append(storyboard.SBID); }

        public void Append(LessonMap map) { AppendMapUnder(Root, map); }

        public void AppendChild(Storyboard parent, LessonMap map) { AppendChild(parent.SBID, map); }

        public bool Contains(Storyboard storyboard) { return storyboard != null && Contains(storyboard.SBID); }

        public string FirstSBID() { return FirstID(); }

        /// <summary>The first storyboard of the map, or null when the map is empty.</summary>
        public Storyboard FirstStoryboard(StoryboardCollection storyboards) { return storyboards[FirstID()]; }

        /// <summary>
        /// The part of the map a location names: EndPoint "_current" (or empty) is the start
        /// storyboard alone, "_lastDescendant" the start with all its descendants, and an SBID
        /// the siblings from the start to that one, with their descendants.
        /// </summary>
        public LessonMap GetMapFromLocation(LocationData location, Storyboard storyboard)
        {
            var result = new LessonMap(Name);
            string start = string.IsNullOrEmpty(location?.StartPoint) ? storyboard?.SBID : location.StartPoint;
            var n = Find(start);
            if (n == null) return result;
            string end = location?.EndPoint ?? "";
            if (end == "" || end == "_current")
            {
                result.Append(n.ID);
            }
            else if (end == "_lastDescendant")
            {
                result.Root.Children.Add(CopyNode(n, result.Root));
            }
            else
            {
                var siblings = n.Parent.Children;
                for (int i = siblings.IndexOf(n); i < siblings.Count; i++)
                {
                    result.Root.Children.Add(CopyNode(siblings[i], result.Root));
                    if (string.Equals(siblings[i].ID, end, StringComparison.OrdinalIgnoreCase)) break;
                }
            }
            return result;
        }

        /// <summary>The descendants of a storyboard, its children at the top.</summary>
        public LessonMap GetMapOfDescendants(string sbid)
        {
            var result = new LessonMap(Name);
            DescendantsInto(sbid, result);
            return result;
        }

        public void InsertBefore(Storyboard existing, Storyboard storyboard) { InsertBefore(existing.SBID, new[] { storyboard.SBID }); }

        public void InsertBefore(Storyboard existing, LessonMap map) { InsertMapBefore(existing.SBID, map); }

        /// <summary>The SBID after the storyboard in linear order, or null at the end.</summary>
        public string NextLinearOf(Storyboard storyboard)
        {
            string id = NextLinearOf(storyboard?.SBID);
            return id == "" ? null : id;
        }

        public Storyboard NextLinearOf(Storyboard storyboard, StoryboardCollection storyboards)
        {
            return storyboards[NextLinearOf(storyboard?.SBID)];
        }

        /// <summary>The SBID before the storyboard in linear order, or null at the start.</summary>
        public string PreviousLinearOf(Storyboard storyboard)
        {
            string id = PreviousLinearOf(storyboard?.SBID);
            return id == "" ? null : id;
        }

        /// <summary>The parent storyboard, or null at the top.</summary>
        public Storyboard ParentOf(Storyboard storyboard, StoryboardCollection storyboards)
        {
            return storyboards[ParentOf(storyboard?.SBID)];
        }

        public void Remove(Storyboard storyboard, bool removeChildren) { Remove(storyboard.SBID, removeChildren); }

        /// <summary>The mapped storyboards found in the collection, in linear order.</summary>
        public Storyboard[] ToArray(StoryboardCollection storyboards)
        {
            return ToArray().Select(id => storyboards[id]).Where(sb => sb != null).ToArray();
        }

        public StoryboardCollection ToCollection(StoryboardCollection storyboards)
        {
            var result = new StoryboardCollection();
            foreach (var sb in ToArray(storyboards)) result.Add(sb);
            return result;
        }

        internal static LessonMap FromXml(XmlElement element)
        {
            var map = new LessonMap();
            map.ReadXml(element);
            return map;
        }

        internal static LessonMap FromJson(JObject json, List<string> errors)
        {
            var map = new LessonMap();
            map.ReadJson(json, errors);
            return map;
        }
    }

    /// <summary>The maps of a lesson; one of them is the default map.</summary>
    public class LessonMapCollection : List<LessonMap>
    {
        private string _defaultName;

        public int Length { get { return Count; } }

        /// <summary>The default map (made when the lesson has none). Setting it replaces the map
        /// of the same name, or puts it first.</summary>
        public LessonMap DefaultMap
        {
            get
            {
                var map = Find(m => string.Equals(m.Name, _defaultName, StringComparison.OrdinalIgnoreCase)) ?? (Count > 0 ? this[0] : null);
                if (map == null)
                {
                    map = new LessonMap(_defaultName ?? "");
                    Add(map);
                }
                return map;
            }
            set
            {
                if (value == null) return;
                int i = FindIndex(m => string.Equals(m.Name, value.Name, StringComparison.OrdinalIgnoreCase));
                if (i < 0)
                {
                    int d = _defaultName == null ? (Count > 0 ? 0 : -1) : FindIndex(m => string.Equals(m.Name, _defaultName, StringComparison.OrdinalIgnoreCase));
                    if (d >= 0) this[d] = value; else Insert(0, value);
                }
                else this[i] = value;
                _defaultName = value.Name;
            }
        }

        internal string DefaultName { get { return _defaultName ?? (Count > 0 ? this[0].Name : ""); } }

        public void Remove(string name)
        {
            RemoveAll(m => string.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The map of that name (ignoring case), or null.</summary>
        public LessonMap this[string name]
        {
            get { return Find(m => string.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase)); }
        }

        public object Clone() { return Clone(true); }

        /// <summary>A new collection; deep copies the maps too, otherwise holds the same maps.</summary>
        public LessonMapCollection Clone(bool deep)
        {
            var copy = new LessonMapCollection { _defaultName = _defaultName };
            foreach (var m in this) copy.Add(deep ? (LessonMap)m.Clone() : m);
            return copy;
        }

        internal XmlElement ToXml(XmlDocument doc)
        {
            var e = doc.CreateElement("maps");
            e.SetAttribute("default", DefaultName);
            foreach (var m in this) e.AppendChild(m.ToXml(doc));
            return e;
        }

        internal static LessonMapCollection FromXml(XmlElement e)
        {
            var maps = new LessonMapCollection();
            if (e == null) return maps;
            foreach (XmlNode n in e.ChildNodes)
            {
                if (n is XmlElement me && me.LocalName == "map") maps.Add(LessonMap.FromXml(me));
            }
            if (e.HasAttribute("default")) maps._defaultName = e.GetAttribute("default");
            return maps;
        }

        internal JObject ToJson()
        {
            var arr = new JArray();
            foreach (var m in this) arr.Add(m.ToJson());
            return new JObject { ["default"] = DefaultName, ["maps"] = arr };
        }

        internal static LessonMapCollection FromJson(JObject json, List<string> errors)
        {
            var maps = new LessonMapCollection();
            if (json == null) return maps;
            if (json["maps"] is JArray arr)
            {
                foreach (var t in arr)
                {
                    if (t is JObject mo) maps.Add(LessonMap.FromJson(mo, errors));
                    else errors?.Add("maps: a map must be an object");
                }
            }
            if (json["default"] != null) maps._defaultName = (string)json["default"];
            return maps;
        }
    }
}
