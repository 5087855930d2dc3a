/*
 * Holds static references, shared across the application, to one CanvasEditor and one
 * LessonProperties instance; each stays null until some code assigns it.
 */
#nullable disable

using System.Windows;
using System.Windows.Controls;
using ImpressionScribe.Dialogs;
using Impression.Persistence;
using ImpressionCanvas;

namespace ImpressionScribe
{
    public class ActiveWindows
    {
        /// <summary>
        /// A single static slot, so assigning it replaces whatever reference was stored before.
        /// </summary>
        public static CanvasEditor CanvasEditor { get; set; } = null;
        public static LessonProperties LessonPropertiesEditor { get; set; } = null;
    }
}
