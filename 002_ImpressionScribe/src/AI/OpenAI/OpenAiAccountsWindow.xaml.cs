using System;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Navigation;
using FontAwesome.WPF;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Tells writers how to find and paste their OpenAI API key.
    /// See <see cref="AiAuth.GetApiKey"/> for how Scribe resolves it afterwards.
    /// </summary>
    public partial class AiAccountsWindow : Window
    {
        private static readonly Brush OkBackground       = new SolidColorBrush(Color.FromRgb(230, 244, 234));
        private static readonly Brush OkForeground       = new SolidColorBrush(Color.FromRgb( 30, 107,  52));
        private static readonly Brush ErrorBackground    = new SolidColorBrush(Color.FromRgb(251, 236, 236));
        private static readonly Brush ErrorForeground    = new SolidColorBrush(Color.FromRgb(178,  58,  58));
        private static readonly Brush BusyBackground     = new SolidColorBrush(Color.FromRgb(238, 243, 245));
        private static readonly Brush BusyForeground     = new SolidColorBrush(Color.FromRgb( 95, 107, 112));

        /// <summary>
        /// Cancelled when a newer check starts or the window closes; CheckAsync compares it by
        /// reference to tell whether it is still the latest check.
        /// </summary>
        private CancellationTokenSource _check;
        /// <summary>
        /// Set while code copies the key between the two boxes, so OnKeyEdited ignores those
        /// programmatic changes and keeps the status pill.
        /// </summary>
        private bool _syncingKeyBoxes;

        public AiAccountsWindow()
        {
            InitializeComponent();
            Loaded += OnLoaded;
            // A check still running after close returns null from CheckAsync and never touches the
            // closed window's controls.
            Closed += (s, e) => _check?.Cancel();
        }

        /// <summary>The key the writer has typed (whichever visible box they used).</summary>
        private string Key => (txtOpenAIKey.Visibility == Visibility.Visible ? txtOpenAIKey.Password : txtOpenAIKeyPlain.Text)?.Trim() ?? string.Empty;

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            btnOpenAIEye.Checked   += (s, args) => ShowKey(true);
            btnOpenAIEye.Unchecked += (s, args) => ShowKey(false);

            // Loading the saved key raises PasswordChanged; the flag keeps that from counting as a
            // writer's edit.
            _syncingKeyBoxes = true;
            // GetApiKey may return the environment variable's value, so the box can show a key
            // that is not saved in Scribe yet.
            txtOpenAIKey.Password = AiAuth.GetApiKey() ?? string.Empty;
            _syncingKeyBoxes = false;

            envNotice.Visibility = AiAuth.HasEnvironmentKey ? Visibility.Visible : Visibility.Collapsed;
            txtOpenAIKey.Focus();
        }

        private void ShowKey(bool show)
        {
            // Both boxes raise change events when assigned below; the flag stays set until both
            // assignments are done.
            _syncingKeyBoxes = true;

            if (show)
            {
                txtOpenAIKeyPlain.Text = txtOpenAIKey.Password;
                txtOpenAIKeyPlain.Visibility = Visibility.Visible;
                txtOpenAIKey.Visibility = Visibility.Collapsed;
                txtOpenAIKeyPlain.Focus();
                // Put the caret after the copied key instead of at the start, which is where it
                // lands after Text is set.
                txtOpenAIKeyPlain.CaretIndex = txtOpenAIKeyPlain.Text.Length;
            }
            else
            {
                txtOpenAIKey.Password = txtOpenAIKeyPlain.Text;
                txtOpenAIKey.Visibility = Visibility.Visible;
                txtOpenAIKeyPlain.Visibility = Visibility.Collapsed;
                txtOpenAIKey.Focus();
            }

            _syncingKeyBoxes = false;
            eyeIcon.Icon = show ? FontAwesomeIcon.EyeSlash : FontAwesomeIcon.Eye;
        }

        private void OnKeyEdited(object sender, RoutedEventArgs e)
        {
            if (_syncingKeyBoxes) return;

            // A previous result no longer applies to a different key.
            statusPill.Visibility = Visibility.Collapsed;
        }

        private async void OnTest(object sender, RoutedEventArgs e)
        {
            await CheckAsync();
        }

        private async void OnSave(object sender, RoutedEventArgs e)
        {
            var result = await CheckAsync();
            // Null means a newer check or closing the window took over, and that path owns the
            // outcome, so Save does nothing.
            if (result == null) return;

            if (!result.Succeeded)
            {
                // A connectivity problem is not proof the key is bad, so let the writer decide.
                if (!result.CouldNotReach) return;

                var answer = MessageBox.Show(this,
                    "Scribe couldn't reach OpenAI to check this key.\n\nSave it anyway?",
                    "AI setup", MessageBoxButton.YesNo, MessageBoxImage.Question);
                if (answer != MessageBoxResult.Yes) return;
            }

            try
            {
                // Key is read again here, after the check; the disabled buttons during the check
                // keep it the same key that was tested.
                AiAuth.SaveApiKey(Key);
            }
            catch (Exception ex)
            {
                ShowStatus(ok: false, message: "The key could not be saved: " + ex.Message);
                return;
            }

            DialogResult = true;
        }

        /// <summary>
        /// Asks OpenAI whether the typed key is accepted. Returns the outcome, or null when a newer
        /// check or closing the window superseded this one; the newer check then owns the button
        /// state and the pill once it finishes.
        /// </summary>
        private async Task<AiAuth.KeyCheckResult> CheckAsync()
        {
            // Starting a check cancels the previous one, so only the newest key's result reaches
            // the pill.
            _check?.Cancel();
            var check = _check = new CancellationTokenSource();

            SetBusy(true);
            ShowStatus(ok: null, message: "Checking the key with OpenAI…");

            try
            {
                var result = await AiAuth.CheckKeyAsync(Key, check.Token);
                // The cancel can arrive after the HTTP call has already finished; without this
                // check a stale result would overwrite a newer check's pill.
                if (check.IsCancellationRequested) return null;

                ShowStatus(ok: result.Succeeded, message: result.Message);
                return result;
            }
            catch (OperationCanceledException) { return null; }
            finally
            {
                // Only the latest check re-enables the buttons; a superseded one leaves them
                // disabled while the newer one runs.
                if (ReferenceEquals(_check, check)) SetBusy(false);
            }
        }

        private void SetBusy(bool busy)
        {
            btnTest.IsEnabled = !busy;
            btnSave.IsEnabled = !busy;
        }

        /// <param name="ok">null while checking, the writer's cue that something is happening.</param>
        private void ShowStatus(bool? ok, string message)
        {
            statusPill.Background = ok == true ? OkBackground : (ok == false ? ErrorBackground : BusyBackground);
            var foreground        = ok == true ? OkForeground : (ok == false ? ErrorForeground : BusyForeground);
            statusDot.Fill        = foreground;
            lblTest.Foreground    = foreground;
            lblTest.Text          = message;
            statusPill.Visibility = Visibility.Visible;
        }

        private async void OnRemoveEnvironmentKey(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(Key))
            {
                // Removing it would strand the writer with no key at all.
                ShowStatus(ok: false, message: "Enter the key above before removing the environment variable.");
                return;
            }

            // Disabled for the whole save and removal; it is re-enabled only on failure, because
            // success hides the notice.
            btnRemoveEnv.IsEnabled = false;

            try
            {
                // Saving first means that if removal fails, the key is already stored and
                // GetApiKey still finds it.
                AiAuth.SaveApiKey(Key);   // so Scribe has somewhere to go next time
                // Awaited off the UI thread; see RemoveEnvironmentKeyAsync.
                await AiAuth.RemoveEnvironmentKeyAsync();
                envNotice.Visibility = Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                btnRemoveEnv.IsEnabled = true;
                ShowStatus(ok: false, message: "The environment variable could not be removed: " + ex.Message);
            }
        }

        private void OnOpenLink(object sender, RequestNavigateEventArgs e)
        {
            try
            {
                Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri) { UseShellExecute = true });
            }
            catch (Exception)
            {
                // A failed launch costs the writer nothing worse than the link it can't follow.
            }
            // Marks the navigation handled even when the launch fails, so the Hyperlink does not
            // try to navigate on its own.
            e.Handled = true;
        }
    }
}
