/*
 * Defines four application-wide routed UI commands, each with a keyboard shortcut. Windows wire
 * them up through CommandBindings, so a shortcut only acts where a binding handles the command.
 * Exit uses Ctrl+Q, Import uses Ctrl+I, CloseTemplate uses Ctrl+W and Delete uses the Delete key.
 */
using System.Windows.Input;

namespace ImpressionScribe.Dialogs
{
    public static class CustomMenuCommands
    {
        /// <summary>
        /// Display text and command name are both "Exit", and the owner type is this class. Ctrl+Q
        /// raises it from anywhere that routes to a matching CommandBinding.
        /// </summary>
        public static readonly RoutedUICommand Exit = new RoutedUICommand
                (
                        "Exit",
                        "Exit",
                        typeof(CustomMenuCommands),
                        new InputGestureCollection()
                        {
                            new KeyGesture(Key.Q, ModifierKeys.Control)
                        }
                );


        public static readonly RoutedUICommand Import = new RoutedUICommand
                (
                        "Import",
                        "Import",
                        typeof(CustomMenuCommands),
                        new InputGestureCollection()
                        {
                            new KeyGesture(Key.I, ModifierKeys.Control)
                        }
                );

        /// <summary>
        /// The text "Close Template" contains a space, so the command name is not a valid
        /// identifier.
        /// </summary>
        public static readonly RoutedUICommand CloseTemplate = new RoutedUICommand
                (
                        "Close Template",
                        "Close Template",
                        typeof(CustomMenuCommands),
                        new InputGestureCollection()
                        {
                            new KeyGesture(Key.W, ModifierKeys.Control)
                        }
                );

        /// <summary>
        /// Delete is bound to the Delete key, separate from the CloseTemplate gesture.
        /// </summary>
        public static readonly RoutedUICommand Delete = new RoutedUICommand
                (
                        "Delete",
                        "Delete",
                        typeof(CustomMenuCommands),
                        new InputGestureCollection()
                        {
                            new KeyGesture(Key.Delete)
                        }
                );
    }
}
