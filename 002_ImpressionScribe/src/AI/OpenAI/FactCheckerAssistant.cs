using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// The Fact Check tab: checks the open lesson's claims against its reference documents with FactCheckerService
    /// and lists each claim with its verdict.
    /// </summary>
    public sealed class FactCheckerAssistant : UserControl
    {
        private readonly Button _check = new Button { Content = "Check facts", Padding = new Thickness(12, 4, 12, 4), HorizontalAlignment = HorizontalAlignment.Left };
        private readonly TextBlock _status = new TextBlock { TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 6, 0, 6) };
        private readonly ObservableCollection<CheckedFactItemRow> _rows = new ObservableCollection<CheckedFactItemRow>();
        private CancellationTokenSource _cts;

        public FactCheckerAssistant()
        {
            var grid = new DataGrid { ItemsSource = _rows, IsReadOnly = true, AutoGenerateColumns = true };
            var panel = new DockPanel { Margin = new Thickness(8) };
            DockPanel.SetDock(_check, Dock.Top);
            DockPanel.SetDock(_status, Dock.Top);
            panel.Children.Add(_check);
            panel.Children.Add(_status);
            panel.Children.Add(grid);
            Content = panel;
            _check.Click += async (s, e) => await CheckAsync();
        }

        private async System.Threading.Tasks.Task CheckAsync()
        {
            if (_cts != null) { _cts.Cancel(); return; }
            var session = GrammarAssistant.FindSession(this);
            if (session == null) { _status.Text = "Sign in to an AI account first."; return; }
            if (StateData.Lesson == null) { _status.Text = "Open a lesson first."; return; }
            _cts = new CancellationTokenSource();
            _check.Content = "Stop";
            _rows.Clear();
            try
            {
                var library = ReferenceLibraryConnection.Current;
                var source = library == null ? null : await library.GetSourceAsync(_cts.Token, StateData.Lesson.LessonID);
                if (source == null) { _status.Text = "This lesson has no references to check against. Tick them in the Research panel."; return; }
                var result = await new FactCheckerService(session).FactCheckLessonAsync(StateData.Lesson.ToXmlString(), new FactCheckFieldCatalog(), new HashSet<string>(),
                    null, source.Item1, null, progress: new Progress<string>(message => _status.Text = message), token: _cts.Token);
                if (!result.Ok) { _status.Text = result.Error; return; }
                int index = 1;
                foreach (var item in result.Report.items ?? new List<FactCheckerReport.Item>())
                    _rows.Add(new CheckedFactItemRow { Index = index++, Claim = item.claim, Check = item.check, Classification = item.classification, Notes = item.notes, Evidence = string.Join("; ", item.evidence ?? new List<string>()), SourcePath = item.sourcePath });
                var summary = result.Report.summary;
                _status.Text = summary == null ? "Done." : $"Checked {summary.checkedClaims} of {summary.totalCandidates} claims: {summary.supported} supported, {summary.unsupported} unsupported, {summary.contradicted} contradicted.";
            }
            catch (OperationCanceledException) { _status.Text = "Canceled."; }
            catch (Exception ex) { _status.Text = ex.Message; }
            finally
            {
                _cts?.Dispose();
                _cts = null;
                _check.Content = "Check facts";
            }
        }
    }
}
