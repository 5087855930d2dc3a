using System.Windows.Controls;
using System.Xml.Linq;
using Impression.Components;
using Impression.Persistence;

namespace Impression.Editors.DataEditors.UserControls
{
    /// <summary>
    /// A panel of layout controls over the storyboard's own properties that reports their
    /// changes and focus as its own, with one change type for all of them.
    /// </summary>
    public abstract class PropertyPanel : UserControl, IEditorControl
    {
        private readonly LayoutGenerator _generator;
        private readonly DataChangeTypes _changeType;

        protected PropertyPanel(XElement layout, Storyboard storyboard, DataChangeTypes changeType)
        {
            _changeType = changeType;
            var panel = new StackPanel();
            Content = panel;
            _generator = new LayoutGenerator(panel);
            _generator.SetLayout(layout, storyboard?.Properties ?? new PersistedPropertiesCollection("properties"),
                (s, e) => DataChanged?.Invoke(this, new DataChangedEventArgs(e.PropertyName, e.NewData, e.OldData, _changeType, e.ModifiedObject)),
                (s, e) => PropertyFocusChanged?.Invoke(this, e));
        }

        public event DataChangedEventHandler DataChanged;
        public event PropertyFocusChangedEventHandler PropertyFocusChanged;

        /// <summary>Shows a property again after it was changed elsewhere (undo, an assistant).</summary>
        public void UpdateProperty(string propertyName)
        {
            _generator.UpdateProperty(propertyName);
        }
    }

    /// <summary>The properties every storyboard has, laid out by the project's common layout.</summary>
    public class CommonPropertiesPanel : PropertyPanel
    {
        public CommonPropertiesPanel(XElement commonLayout, Storyboard storyboard) : base(commonLayout, storyboard, DataChangeTypes.CommonPropertiesChange) { }
    }

    /// <summary>Assessment, remediation and feedback settings of a question storyboard.</summary>
    public class RemediationAndFeedbackPanel : PropertyPanel
    {
        private static readonly XElement Layout = XElement.Parse(@"<Layout>
  <SectionTitle caption='Remediation and Feedback' />
  <Checkbox propertyName='IsAssessment' caption='Is assessment question' />
  <Selector propertyName='RemediationType' caption='Remediation and feedback options'>
    <Option value='' /><Option value='storyboard range;' /><Option value='custom messages;' /><Option value='storyboard range; custom messages;' />
  </Selector>
  <StoryboardRange propertyName='RemediationRange' caption='Remediation' />
  <TextField propertyName='RemedMessageCorrect' caption='Correct feedback' lines='2' />
  <Audio propertyName='RemedNarrationCorrect' caption='Correct feedback narration' />
  <TextField propertyName='RemedMessageIncorrect' caption='Incorrect feedback' lines='2' />
  <Audio propertyName='RemedNarrationIncorrect' caption='Incorrect feedback narration' />
  <TextField propertyName='RemedMessageSomeCorrect' caption='Some correct' lines='2' />
  <Audio propertyName='RemedNarrationSomeCorrect' caption='Some correct narration' />
</Layout>");

        public RemediationAndFeedbackPanel(Storyboard storyboard) : base(Layout, storyboard, DataChangeTypes.ResponseFeedbackPropertiesChange) { }
    }
}
