// Stands in for Xceed.Wpf.Toolkit.MessageBox (Extended.Wpf.Toolkit, not served here); written for 002 (scribe):
// the themed message box, shown here as the WPF one.
using System.Windows;

namespace Xceed.Wpf.Toolkit
{
    /// <summary>
    /// Each Show opens the system WPF dialog, whereas Xceed's MessageBox shows its own styled
    /// window and has further overloads taking a Style.
    /// </summary>
    public static class MessageBox
    {
        public static MessageBoxResult Show(string messageText) =>
            System.Windows.MessageBox.Show(messageText);

        public static MessageBoxResult Show(string messageText, string caption, MessageBoxButton button) =>
            System.Windows.MessageBox.Show(messageText, caption, button);

        public static MessageBoxResult Show(string messageText, string caption, MessageBoxButton button, MessageBoxImage icon) =>
            System.Windows.MessageBox.Show(messageText, caption, button, icon);

        public static MessageBoxResult Show(string messageText, string caption, MessageBoxButton button, MessageBoxImage icon, MessageBoxResult defaultResult) =>
            System.Windows.MessageBox.Show(messageText, caption, button, icon, defaultResult);

        public static MessageBoxResult Show(Window owner, string messageText) =>
            owner == null ? Show(messageText) : System.Windows.MessageBox.Show(owner, messageText);

        public static MessageBoxResult Show(Window owner, string messageText, string caption, MessageBoxButton button) =>
            owner == null ? Show(messageText, caption, button) : System.Windows.MessageBox.Show(owner, messageText, caption, button);

        public static MessageBoxResult Show(Window owner, string messageText, string caption, MessageBoxButton button, MessageBoxImage icon) =>
            owner == null ? Show(messageText, caption, button, icon) : System.Windows.MessageBox.Show(owner, messageText, caption, button, icon);
    }
}
