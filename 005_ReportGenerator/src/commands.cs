/*
 * Declares four routed commands owned by Commands; what each one does depends on the command
 * bindings that handle it, because a RoutedCommand carries no logic of its own.
 */
using System.Windows.Input;

namespace ReportGenerator
{
    public static class Commands
    {
        public static readonly RoutedCommand PreviewStoryboard = new RoutedCommand("PreviewStoryboard", typeof(Commands));
        public static readonly RoutedCommand PreviewLesson = new RoutedCommand("PreviewLesson", typeof(Commands));
        public static readonly RoutedCommand CloseProject = new RoutedCommand("CloseProject", typeof(Commands));
        public static readonly RoutedCommand Revert = new RoutedCommand("Revert", typeof(Commands));
    }
}
