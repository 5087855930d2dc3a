/*
 * Logs a failed database operation as a recoverable exception and, unless notifyUser is false,
 * shows an error box with the innermost exception's message. Every step is wrapped in its own
 * try/catch, so reporting does not throw back to the caller.
 */
using System;
using System.Windows;
using System.Windows.Threading;

namespace ImpressionScribe
{
    internal static class DatabaseFailure
    {
        internal static void Report(string operation, Exception error, bool notifyUser = true)
        {
            try { Logger.LogRecoverableException("Database: " + operation, error); } catch { }
            if (!notifyUser)
                return;
            try
            {
                string detail = error?.GetBaseException().Message ?? "Unknown database error.";
                Action show = delegate { try { MessageBox.Show("Scribe could not " + operation + ".\n\n" + detail, "Database Error", MessageBoxButton.OK, MessageBoxImage.Error); } catch {} };
                Dispatcher dispatcher = Application.Current?.Dispatcher;
                // When called off the UI thread the box is posted to the application's dispatcher
                // instead of being shown directly; with no application dispatcher it is shown on
                // the calling thread.
                if (dispatcher != null && !dispatcher.CheckAccess()) dispatcher.BeginInvoke(show);
                else show();
            }
            catch { }
        }
    }
}
