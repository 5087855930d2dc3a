using System.Windows;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Shows message boxes over a sensible owner: the given window when it is visible, otherwise
    /// the last owner used, the active window, or the application's main window.
    /// </summary>
    internal static class AiMessageBox
    {
        /// <summary>
        /// Remembered so later calls whose context has no visible window still get an owner.
        /// </summary>
        private static Window _lastOwner;

        public static void RegisterOwner(Window owner)
        {
            // Resolution may itself fall back to another window, and that window is recorded as
            // well.
            var o = ResolveOwner(owner);
            if (IsValidOwner(o))
                _lastOwner = o;
        }

        public static MessageBoxResult Show(DependencyObject ownerContext, string messageBoxText, string caption = "",
                                            MessageBoxButton button = MessageBoxButton.OK, MessageBoxImage icon = MessageBoxImage.None)
        {
            var ownerWindow = ResolveOwner(ownerContext);
            if (ownerWindow == null)
                return MessageBox.Show(messageBoxText, caption, button, icon);

            return MessageBox.Show(ownerWindow, messageBoxText, caption, button, icon);
        }

        public static MessageBoxResult Show(Window owner, string messageBoxText, string caption = "",
                                            MessageBoxButton button = MessageBoxButton.OK, MessageBoxImage icon = MessageBoxImage.None)
        {
            owner = ResolveOwner(owner);
            if (owner == null)
                return MessageBox.Show(messageBoxText, caption, button, icon);

            return MessageBox.Show(owner, messageBoxText, caption, button, icon);
        }

        private static Window ResolveOwner(DependencyObject ownerContext)
        {
            Window owner = null;
            if (ownerContext is Window w)
                owner = w;
            else if (ownerContext != null)
                owner = Window.GetWindow(ownerContext);

            // Order of fallbacks: the window named in the context, the last owner, an active
            // visible window, then the main window.
            if (!IsValidOwner(owner))
                owner = _lastOwner;

            // When called from WPF tabs, the owner on the Visual tree may not be a real Window.
            // Keep a lightweight fallback so modal operations still have something concrete to attach to.
            if (!IsValidOwner(owner) && Application.Current != null)
            {
                foreach (Window window in Application.Current.Windows)
                {
                    if (IsValidOwner(window) && window.IsActive)
                    {
                        owner = window;
                        break;
                    }
                }
            }

            if (!IsValidOwner(owner) && Application.Current != null)
                owner = Application.Current.MainWindow;

            if (IsValidOwner(owner))
            {
                // Every successful resolution updates the remembered owner, not only
                // RegisterOwner.
                _lastOwner = owner;
                return owner;
            }

            // Null makes the callers show an ownerless message box.
            return null;
        }

        private static bool IsValidOwner(Window owner)
        {
            // Hidden or closed windows cannot serve as owners, so being visible is the only test
            // applied.
            return owner != null && owner.IsVisible;
        }
    }
}
