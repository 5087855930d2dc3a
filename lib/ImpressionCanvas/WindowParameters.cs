/*
 * Keeps a window's size, position and state between runs in an XML file under the user's local
 * application data folder. The constructor starts from the property defaults and overwrites each
 * value that the file holds and that parses. Save writes all five values back as attributes of one
 * root element. Numbers are written and read in the invariant culture, so a file stays readable
 * after the user's regional settings change.
 */
using System;
using System.Globalization;
using System.IO;
using System.Windows;
using System.Xml.Linq;

namespace ImpressionCanvas
{
    /// <summary>
    /// Where the canvas editor window was last: read from the user's settings file when made,
    /// written back by Save.
    /// </summary>
    public class WindowParameters
    {
        private static readonly string File = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Impression", "Scribe", "CanvasEditorWindow.xml");

        public WindowParameters()
        {
            try
            {
                if (!System.IO.File.Exists(File)) return;
                var root = XElement.Load(File);
                // The auto-property initializers have already run, so a missing or unparsable
                // attribute keeps the default: a width of "abc" leaves 1000.
                WindowWidth = Read(root, "width", WindowWidth);
                WindowHeight = Read(root, "height", WindowHeight);
                WindowLeft = Read(root, "left", WindowLeft);
                WindowTop = Read(root, "top", WindowTop);
                // A missing attribute or an unknown name keeps Normal. Enum.TryParse also accepts
                // numeric text such as "2", even one that matches no named state.
                if (Enum.TryParse((string)root.Attribute("state"), out WindowState state)) WindowState = state;
            }
            catch (Exception)
            {
                // An unreadable file leaves the defaults.
            }
        }

        public double WindowWidth { get; set; } = 1000;
        public double WindowHeight { get; set; } = 750;
        public double WindowLeft { get; set; } = 100;
        public double WindowTop { get; set; } = 100;
        public WindowState WindowState { get; set; } = WindowState.Normal;

        public void Save()
        {
            // Creates the nested folders when they are absent. Unlike the constructor, Save has no
            // catch, so I/O errors reach the caller.
            Directory.CreateDirectory(Path.GetDirectoryName(File));
            new XElement("window",
                new XAttribute("width", WindowWidth.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("height", WindowHeight.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("left", WindowLeft.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("top", WindowTop.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("state", WindowState.ToString())).Save(File);
        }

        private static double Read(XElement root, string name, double fallback)
        {
            // NumberStyles.Float accepts a sign, a decimal point and an exponent but no thousands
            // separator, so "1,000" falls back.
            return double.TryParse((string)root.Attribute(name), NumberStyles.Float, CultureInfo.InvariantCulture, out double value) ? value : fallback;
        }
    }
}
