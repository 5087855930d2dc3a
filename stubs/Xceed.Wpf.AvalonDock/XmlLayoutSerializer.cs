// Stand-in for Xceed AvalonDock's layout serializer (Xceed.Wpf.AvalonDock.Layout.Serialization): writes the
// layout tree of a DockingManager as XML and reads it back, asking the caller for each content by its ContentId.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using System.Xml.Linq;

namespace Xceed.Wpf.AvalonDock.Layout.Serialization
{
    public class LayoutSerializationCallbackEventArgs : System.ComponentModel.CancelEventArgs
    {
        public LayoutSerializationCallbackEventArgs(LayoutContent model, object previousContent)
        {
            Model = model;
            Content = previousContent;
        }

        public LayoutContent Model { get; }
        public object Content { get; set; }
    }

    public class XmlLayoutSerializer
    {
        private readonly DockingManager _manager;

        public XmlLayoutSerializer(DockingManager manager)
        {
            _manager = manager ?? throw new ArgumentNullException(nameof(manager));
        }

        public event EventHandler<LayoutSerializationCallbackEventArgs> LayoutSerializationCallback;

        public void Serialize(TextWriter writer) => ToXml(_manager.Layout).Save(writer);

        public void Deserialize(TextReader reader) => Apply(XDocument.Load(reader));

        private static XDocument ToXml(LayoutRoot root)
        {
            var element = new XElement(nameof(LayoutRoot));
            if (root.RootPanel != null) element.Add(new XElement("RootPanel", Write(root.RootPanel)));
            AddSide(element, "BottomSide", root.BottomSide);
            element.Add(new XElement("Hidden", root.Hidden.Children.Select(Write)));
            return new XDocument(element);
        }

        private static void AddSide(XElement parent, string name, LayoutAnchorSide side)
        {
            if (side != null) parent.Add(new XElement(name, Write(side)));
        }

        private static XElement Write(ILayoutElement element)
        {
            var x = new XElement(element.GetType().Name);
            if (element is ILayoutPositionableElement sized)
            {
                x.SetAttributeValue("DockWidth", Length(sized.DockWidth));
                x.SetAttributeValue("DockHeight", Length(sized.DockHeight));
                x.SetAttributeValue("DockMinWidth", sized.DockMinWidth.ToString(CultureInfo.InvariantCulture));
                x.SetAttributeValue("DockMinHeight", sized.DockMinHeight.ToString(CultureInfo.InvariantCulture));
            }
            if (element is LayoutPanel panel) x.SetAttributeValue("Orientation", panel.Orientation);
            if (element is LayoutContent content)
            {
                x.SetAttributeValue("ContentId", content.ContentId);
                x.SetAttributeValue("Title", content.Title);
                x.SetAttributeValue("IsSelected", content.IsSelected);
                x.SetAttributeValue("IsActive", content.IsActive);
                x.SetAttributeValue("CanClose", content.CanClose);
                x.SetAttributeValue("FloatingWidth", content.FloatingWidth.ToString(CultureInfo.InvariantCulture));
                x.SetAttributeValue("FloatingHeight", content.FloatingHeight.ToString(CultureInfo.InvariantCulture));
                x.SetAttributeValue("FloatingLeft", content.FloatingLeft.ToString(CultureInfo.InvariantCulture));
                x.SetAttributeValue("FloatingTop", content.FloatingTop.ToString(CultureInfo.InvariantCulture));
            }
            if (element is LayoutAnchorable anchorable)
            {
                x.SetAttributeValue("CanHide", anchorable.CanHide);
                x.SetAttributeValue("CanAutoHide", anchorable.CanAutoHide);
                x.SetAttributeValue("AutoHideWidth", anchorable.AutoHideWidth.ToString(CultureInfo.InvariantCulture));
                x.SetAttributeValue("AutoHideHeight", anchorable.AutoHideHeight.ToString(CultureInfo.InvariantCulture));
            }
            if (element is ILayoutContainer container && !(element is LayoutRoot))
                x.Add(container.Children.Select(Write));
            return x;
        }

        private static string Length(GridLength length) =>
            length.IsStar ? length.Value.ToString(CultureInfo.InvariantCulture) + "*"
            : length.IsAuto ? "Auto" : length.Value.ToString(CultureInfo.InvariantCulture);

        private static GridLength ParseLength(string text)
        {
            if (string.IsNullOrEmpty(text)) return new GridLength(1, GridUnitType.Star);
            if (text == "Auto") return GridLength.Auto;
            if (text.EndsWith("*")) return new GridLength(double.Parse(text.TrimEnd('*'), CultureInfo.InvariantCulture), GridUnitType.Star);
            return new GridLength(double.Parse(text, CultureInfo.InvariantCulture));
        }

        private void Apply(XDocument document)
        {
            XElement rootElement = document.Root;
            if (rootElement == null || rootElement.Name != nameof(LayoutRoot))
                throw new InvalidOperationException("Not a dock layout.");

            var root = new LayoutRoot();
            XElement panel = rootElement.Element("RootPanel")?.Elements().FirstOrDefault();
            if (panel != null) root.RootPanel = (LayoutPanel)Read(panel);
            root.BottomSide = ReadSide(rootElement, "BottomSide");
            foreach (XElement hidden in rootElement.Element("Hidden")?.Elements() ?? Enumerable.Empty<XElement>())
                root.Hidden.Children.Add((LayoutAnchorable)Read(hidden));

            // Each content asks the caller for its control; a cancelled one is left out.
            foreach (LayoutContent content in root.Descendents().OfType<LayoutContent>().ToList())
            {
                // Content always starts as null here. AvalonDock passes the content that the
                // manager's current layout holds under the same ContentId, and with no handler it
                // keeps that content instead of leaving it null.
                var args = new LayoutSerializationCallbackEventArgs(content, null);
                LayoutSerializationCallback?.Invoke(this, args);
                if (args.Cancel)
                    content.Parent?.RemoveChild(content);
                else
                    content.Content = args.Content;
            }
            root.CollectGarbage();
            _manager.Layout = root;
        }

        private LayoutAnchorSide ReadSide(XElement rootElement, string name)
        {
            XElement side = rootElement.Element(name)?.Elements().FirstOrDefault();
            return side == null ? null : (LayoutAnchorSide)Read(side);
        }

        private static ILayoutElement Read(XElement x)
        {
            Type type = typeof(LayoutRoot).Assembly.GetType(typeof(LayoutRoot).Namespace + "." + x.Name.LocalName);
            if (type == null || !typeof(ILayoutElement).IsAssignableFrom(type))
                throw new InvalidOperationException("Unknown layout element " + x.Name.LocalName + ".");
            var element = (ILayoutElement)Activator.CreateInstance(type);

            if (element is ILayoutPositionableElement sized)
            {
                sized.DockWidth = ParseLength((string)x.Attribute("DockWidth"));
                sized.DockHeight = ParseLength((string)x.Attribute("DockHeight"));
                sized.DockMinWidth = Number(x, "DockMinWidth", 25);
                sized.DockMinHeight = Number(x, "DockMinHeight", 25);
            }
            if (element is LayoutPanel panel)
            {
                panel.Children.Clear();
                if (Enum.TryParse((string)x.Attribute("Orientation"), out System.Windows.Controls.Orientation orientation)) panel.Orientation = orientation;
            }
            if (element is LayoutContent content)
            {
                content.ContentId = (string)x.Attribute("ContentId");
                content.Title = (string)x.Attribute("Title");
                content.CanClose = (bool?)x.Attribute("CanClose") ?? true;
                content.FloatingWidth = Number(x, "FloatingWidth", 0);
                content.FloatingHeight = Number(x, "FloatingHeight", 0);
                content.FloatingLeft = Number(x, "FloatingLeft", 0);
                content.FloatingTop = Number(x, "FloatingTop", 0);
            }
            if (element is LayoutAnchorable anchorable)
            {
                anchorable.CanHide = (bool?)x.Attribute("CanHide") ?? true;
                anchorable.CanAutoHide = (bool?)x.Attribute("CanAutoHide") ?? true;
                anchorable.AutoHideWidth = Number(x, "AutoHideWidth", 0);
                anchorable.AutoHideHeight = Number(x, "AutoHideHeight", 0);
            }

            foreach (XElement childElement in x.Elements())
            {
                ILayoutElement child = Read(childElement);
                switch (element)
                {
                    case LayoutPanel p: p.Children.Add(child); break;
                    case LayoutDocumentPaneGroup g: g.Children.Add((LayoutDocumentPane)child); break;
                    case LayoutAnchorablePaneGroup g: g.Children.Add((LayoutAnchorablePane)child); break;
                    case LayoutDocumentPane p: p.Children.Add((LayoutContent)child); break;
                    case LayoutAnchorablePane p: p.Children.Add((LayoutAnchorable)child); break;
                    case LayoutAnchorSide s: s.Children.Add((LayoutAnchorGroup)child); break;
                    case LayoutAnchorGroup g: g.Children.Add((LayoutAnchorable)child); break;
                }
            }

            if (element is LayoutContent selectable)
            {
                selectable.IsSelected = (bool?)x.Attribute("IsSelected") ?? false;
            }
            return element;
        }

        private static double Number(XElement x, string name, double fallback) =>
            double.TryParse((string)x.Attribute(name), NumberStyles.Float, CultureInfo.InvariantCulture, out double value) ? value : fallback;
    }
}
