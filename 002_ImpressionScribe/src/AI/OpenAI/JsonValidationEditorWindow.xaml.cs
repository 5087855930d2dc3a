/*
 * A WPF dialog for editing JSON text, checked by a validator function the caller supplies. Each
 * edit restarts a 400 ms timer, and the validator runs only once typing pauses. Its result sets
 * the border colour and the status text, enables or disables Accept, and is stored in _isValid.
 * Accept checks that flag again, then stores the pretty-printed text in EditedJson and sets
 * DialogResult true.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.AI.OpenAI
{
    public partial class JsonValidationEditorWindow : Window
    {
        /// <summary>
        /// Exceptions thrown by this function are caught in OnDebounceTick and reported as an
        /// invalid result.
        /// </summary>
        private readonly Func<string, JsonValidationResult> _validator;
          private readonly DispatcherTimer _debounceTimer;
          /// <summary>
          /// Latest editor text, captured on each change and validated when the timer fires.
          /// </summary>
          private string _pendingText;
          /// <summary>
          /// Starts false, so Accept is refused until a tick has reported the text valid.
          /// </summary>
          private bool _isValid;

          /// <summary>
          /// Set only by a successful Accept and null otherwise, so callers should read it only
          /// after DialogResult is true.
          /// </summary>
          public string EditedJson { get; private set; }

          /// <summary>
          /// Creates a JSON editor window.
          /// </summary>
          /// <param name="title">Window title.</param>
          /// <param name="initialJson">JSON to show at start; it is pretty-printed if it parses.</param>
          /// <param name="validator">Function that validates JSON text and returns a JsonValidationResult.</param>
          public JsonValidationEditorWindow(string title, string initialJson, Func<string, JsonValidationResult> validator)
          {
              InitializeComponent();

              Title = title;
              _validator = validator ?? throw new ArgumentNullException(nameof(validator));

              // Debounce setup
              _debounceTimer = new DispatcherTimer
              {
                  Interval = TimeSpan.FromMilliseconds(400)
              };
              _debounceTimer.Tick += OnDebounceTick;

              // Initialize the avalon editor with pretty JSON.
              string safe = initialJson ?? string.Empty;
              Editor.Text = PrettyPrintJson(safe);
              Editor.Focus();
              // Puts the caret after the last character so typing continues at the end.
              Editor.CaretOffset = Editor.Text.Length;

              _pendingText = Editor.Text;
              // Starts the timer so the initial text is validated after 400 ms even if it is never
              // edited.
              _debounceTimer.Start();
          }

        // --------------------------------------------------------------------
        // Helpers
        // --------------------------------------------------------------------

        private string PrettyPrintJson(string json)
        {
            // Blank input is returned unchanged, because JToken.Parse would throw on it.
            if (string.IsNullOrWhiteSpace(json))
                return json;

            try
            {
                var token = JToken.Parse(json);
                // For example, {"a":1} becomes three lines, with "a": 1 indented by two spaces.
                return token.ToString(Formatting.Indented);
            }
            catch
            {
                // If it can't be parsed, just return as-is.
                return json;
            }
        }

        // --------------------------------------------------------------------
        // Event handlers
        // --------------------------------------------------------------------

        private void Editor_TextChanged(object sender, EventArgs e)
        {
            _pendingText = Editor.Text;

            // Restart debounce timer
            _debounceTimer.Stop();
            // Stopping and restarting resets the interval, so validation runs 400 ms after the
            // last keystroke.
            _debounceTimer.Start();
        }

        private void OnDebounceTick(object sender, EventArgs e)
        {
            // The timer is stopped so that a single pause triggers only one validation.
            _debounceTimer.Stop();

            if (_validator == null)
                return;

            var candidate = _pendingText ?? string.Empty;

            JsonValidationResult result;
            try
            {
                result = _validator(candidate);
            }
            catch (Exception ex)
            {
                // The exception message becomes the status text, so the error is shown in the
                // dialog.
                result = new JsonValidationResult
                {
                    IsValid = false,
                    Errors = "Exception during validation: " + ex.Message
                };
            }


              _isValid = result.IsValid;
              UpdateStatusUi(result);
          }

          private void UpdateStatusUi(JsonValidationResult result)
          {
              if (result.IsValid)
              {
                  EditorBorder.BorderBrush = Brushes.LimeGreen;
                  StatusText.Text = "JSON is valid.";
              }
              else
              {
                  EditorBorder.BorderBrush = Brushes.Red;
                  StatusText.Text = string.IsNullOrWhiteSpace(result.Errors)
                      ? "JSON is NOT valid."
                      : result.Errors;
              }
              // Keeps the button state in step with the stored flag that OnAcceptClick checks.
              AcceptButton.IsEnabled = result.IsValid;
          }

          // --------------------------------------------------------------------
          // Buttons
          // --------------------------------------------------------------------

          private void OnAcceptClick(object sender, RoutedEventArgs e)
          {
              // The flag reflects the most recent timer tick, not necessarily the text as it is
              // right now.
              if (!_isValid)
              {
                  AiMessageBox.Show(this, "JSON is still invalid. Please fix validation errors before accepting.",
                      "Invalid JSON", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                  return;
              }

              try
              {
                  // Final normalization: re-format with our pretty printer
                  EditedJson = PrettyPrintJson(Editor.Text);
                  // Setting DialogResult is only allowed when the window was opened with
                  // ShowDialog; otherwise it throws, and the catch shows the message.
                  DialogResult = true;
              }
              catch (Exception ex)
              {
                  AiMessageBox.Show(this, ex.Message, " Error", MessageBoxButton.OK, MessageBoxImage.None);
              }
              Close();
          }

          private void OnCancelClick(object sender, RoutedEventArgs e)
          {
              try
              {
                  DialogResult = false;
              }
              catch (Exception ex)
              {
                  AiMessageBox.Show(this, ex.Message, " Error", MessageBoxButton.OK, MessageBoxImage.None);
              }
              Close();
          }
      }


      /// <summary>
      /// Validator output; when invalid, Errors is shown as the status text.
      /// </summary>
      public sealed class JsonValidationResult
      {
          public bool IsValid { get; set; }
          public string Errors { get; set; }
      }
  }
