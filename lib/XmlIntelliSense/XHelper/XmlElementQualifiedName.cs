namespace XmlIntelliSense.App.XHelper
{
    /// <summary>
    /// One element name on a path of open XML elements.
    /// </summary>
    public class XmlElementQualifiedName
    {
        public XmlElementQualifiedName(string name)
        {
            Name = name;
        }

        public string Name { get; }

        public override string ToString() => Name;
    }
}
