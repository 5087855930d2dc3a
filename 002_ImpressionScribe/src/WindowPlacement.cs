/*
 * Saves and restores a WPF window's position and state by round-tripping the Win32 WINDOWPLACEMENT
 * structure through user32's GetWindowPlacement and SetWindowPlacement, kept as XML text by one
 * shared XmlSerializer. GetPlacement reads the structure and serializes it. SetPlacement
 * deserializes, adjusts length, flags and showCmd, and applies it. TryGetNormalPosition reads just
 * the restored rectangle without touching any window. The Window overloads use
 * WindowInteropHelper's handle, which is zero until the window's native window exists.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Interop;
using System.Xml;
using System.Xml.Serialization;

namespace ImpressionScribe
{
    /// <summary>
    /// RECT structure required by WINDOWPLACEMENT structure
    /// </summary>
    [Serializable]
    [StructLayout(LayoutKind.Sequential)]
    public struct RECT
    {
        public int Left;
        public int Top;
        public int Right;
        public int Bottom;

        public RECT(int left, int top, int right, int bottom)
        {
            this.Left = left;
            this.Top = top;
            this.Right = right;
            this.Bottom = bottom;
        }
    }

    // POINT structure required by WINDOWPLACEMENT structure
    [Serializable]
    [StructLayout(LayoutKind.Sequential)]
    public struct POINT
    {
        public int X;
        public int Y;

        public POINT(int x, int y)
        {
            this.X = x;
            this.Y = y;
        }
    }

    // WINDOWPLACEMENT structure of Get/SetWindowPlacement, kept as XML in the settings
    [Serializable]
    [StructLayout(LayoutKind.Sequential)]
    public struct WINDOWPLACEMENT
    {
        /// <summary>
        /// SetWindowPlacement expects this to hold the structure's marshalled size, which
        /// SetPlacement sets just before the call.
        /// </summary>
        public int length;
        public int flags;
        public int showCmd;
        public POINT minPosition;
        public POINT maxPosition;
        public RECT normalPosition;
    }

    public static class WindowPlacement
    {
        /// <summary>
        /// Win32 show-command values; a stored minimized state (2) is restored as normal (1).
        /// </summary>
        private const int SW_SHOWNORMAL = 1;
        private const int SW_SHOWMINIMIZED = 2;

        private static Encoding encoding = new UTF8Encoding();
        /// <summary>
        /// Shared by all three methods, so text produced by GetPlacement deserializes in
        /// SetPlacement and TryGetNormalPosition.
        /// </summary>
        private static XmlSerializer serializer = new XmlSerializer(typeof(WINDOWPLACEMENT));

        [DllImport("user32.dll")]
        private static extern bool SetWindowPlacement(IntPtr hWnd, [In] ref WINDOWPLACEMENT lpwndpl);

        [DllImport("user32.dll")]
        private static extern bool GetWindowPlacement(IntPtr hWnd, out WINDOWPLACEMENT lpwndpl);

        /// <summary>
        /// Sets saved placement, show/hide and maximized/restored state to the window
        /// </summary>
        /// <param name="window">Window which placement is need to set</param>
        /// <param name="placementXml">Placement settings</param>
        public static void SetPlacement(this Window window, string placementXml)
        {
            WindowPlacement.SetPlacement(new WindowInteropHelper(window).Handle, placementXml);
        }

        public static void SetPlacement(IntPtr windowHandle, string placementXml)
        {
            // An empty or null string, such as one that was never saved, leaves the window
            // unchanged.
            if (string.IsNullOrEmpty(placementXml))
            {
                return;
            }

            byte[] xmlBytes = encoding.GetBytes(placementXml);

            try
            {
                WINDOWPLACEMENT placement;
                using (MemoryStream memoryStream = new MemoryStream(xmlBytes))
                {
                    placement = (WINDOWPLACEMENT)serializer.Deserialize(memoryStream);
                }

                // Length is recomputed and flags cleared rather than taken from the stored text.
                placement.length = Marshal.SizeOf(typeof(WINDOWPLACEMENT));
                placement.flags = 0;
                // Keeps a window from reopening minimized; any other command, such as maximized
                // (3), passes through unchanged.
                placement.showCmd = (placement.showCmd == SW_SHOWMINIMIZED ? SW_SHOWNORMAL : placement.showCmd);
                // The result of the call is ignored.
                SetWindowPlacement(windowHandle, ref placement);
            }
            catch (InvalidOperationException)
            {
                // Parsing placement XML failed. Fail silently.
            }
        }

        /// <summary>
        /// Retrieves placement of a window
        /// </summary>
        /// <param name="window">Window which placement is needed</param>
        /// <returns>Placement settings</returns>
        public static string GetPlacement(this Window window)
        {
            return WindowPlacement.GetPlacement(new WindowInteropHelper(window).Handle);
        }

        /// <summary>
        /// The result of GetWindowPlacement is ignored; whatever the structure holds afterwards is
        /// serialized.
        /// </summary>
        public static string GetPlacement(IntPtr windowHandle)
        {
            WINDOWPLACEMENT placement;
            placement = new WINDOWPLACEMENT();
            GetWindowPlacement(windowHandle, out placement);

            using (MemoryStream memoryStream = new MemoryStream())
            {
                using (XmlTextWriter xmlTextWriter = new XmlTextWriter(memoryStream, System.Text.Encoding.UTF8))
                {
                    serializer.Serialize(xmlTextWriter, placement);
                    byte[] xmlBytes = memoryStream.ToArray();
                    return encoding.GetString(xmlBytes);
                }
            }
        }

        /// <summary>
        /// Decodes the same XML as SetPlacement but returns only the restored bounds; on false,
        /// rect is the zeroed RECT assigned first.
        /// </summary>
        public static bool TryGetNormalPosition(string placementXml, out RECT rect)
        {
            rect = new RECT();
            if (string.IsNullOrEmpty(placementXml))
            {
                return false;
            }

            try
            {
                WINDOWPLACEMENT placement;
                using (var memoryStream = new MemoryStream(encoding.GetBytes(placementXml)))
                {
                    placement = (WINDOWPLACEMENT)serializer.Deserialize(memoryStream);
                }

                rect = placement.normalPosition;
                return true;
            }
            catch (InvalidOperationException)
            {
                // XmlSerializer reports malformed or mismatched XML as InvalidOperationException,
                // so such text gives false rather than an exception.
                return false;
            }
        }
    }
}
