/*
 * Describes one XML completion entry for the AvalonEdit completion window and decides what markup
 * replaces the typed segment when it is chosen. The constructor used fixes the mode: text alone
 * makes an attribute value, text with a description makes an element, and adding a default makes
 * an attribute. Complete writes the matching markup and places the caret inside it.
 */
using ICSharpCode.AvalonEdit.CodeCompletion;
using ICSharpCode.AvalonEdit.Document;
using ICSharpCode.AvalonEdit.Editing;
using System;
using System.Windows.Media;

namespace ImpressionScribe.UserControls
{
    public class XmlCompletionData : ICompletionData
    {
        /// <summary>
        /// Sets only the attribute-value flag, so Description and Default stay null.
        /// </summary>
        public XmlCompletionData(string text)
        {
            _isAttributeValue = true;
            Text = text;
        }

        public XmlCompletionData(string text, string description)
        {
            Text = text;
            Description = description;
        }

        public XmlCompletionData(string text, string description, object defaultValue)
        {
            // Only this constructor sets _isAttribute; a null defaultValue still counts and gives
            // an empty value on completion.
            _isAttribute = true;
            Text = text;
            Description = description;
            Default = defaultValue;
        }

        public ImageSource Image => null;

        public string Text { get; private set; }
        public object Default { get; private set; }

        public object Content
        {
            get
            {
                if (_isAttribute)
                {
                    // Attribute entries show their description in parentheses, e.g. id (element
                    // id); a null description leaves empty parentheses.
                    return Text + " (" + Description?.ToString() + ")";
                }

                return Text;
            }
        }

        public object Description { get; private set; }
        public double Priority { get; }
        public EventHandler CompletionFinished;
        private readonly bool _isAttribute;
        private readonly bool _isAttributeValue;

        public void Complete(TextArea textArea, ISegment completionSegment, EventArgs insertionRequestEventArgs)
        {
            if (_isAttribute)
            {
                if (Default == null)
                {
                    textArea.Document.Replace(completionSegment, Text + "=\"\"");
                }
                else
                {
                    textArea.Document.Replace(completionSegment, Text + "=\"" + Default?.ToString() + "\"");
                }

                // Steps back over the closing quote so the caret sits inside the value; only
                // attribute completions raise CompletionFinished.
                textArea.Caret.Offset--;
                CompletionFinished?.Invoke(this, new EventArgs());
            }
            else if (_isAttributeValue)
            {
                // A quote right at the caret means the value is already closed, so only the text
                // is inserted. GetCharAt at offset zero is outside this check.
                if (textArea.Caret.Offset < textArea.Document.TextLength && (textArea.Document.GetCharAt(textArea.Caret.Offset).ToString() == "\"" || textArea.Document.GetCharAt(textArea.Caret.Offset).ToString() == "'"))
                {
                    textArea.Document.Replace(completionSegment, Text);
                }
                else
                {
                    // With no quote after the caret, the character before it decides: an open
                    // quote is closed with the same kind, otherwise the text is wrapped in double
                    // quotes.
                    var previous = textArea.Document.GetCharAt(textArea.Caret.Offset - 1).ToString();
                    if (previous == "\"")
                    {
                        textArea.Document.Replace(completionSegment, Text + "\"");
                    }
                    else if (previous == "'")
                    {
                        textArea.Document.Replace(completionSegment, Text + "'");
                    }
                    else
                    {
                        textArea.Document.Replace(completionSegment, "\"" + Text + "\"");
                    }
                }
            }
            else
            {
                var text = Text + "></" + Text + ">";
                textArea.Document.Replace(completionSegment, text);
                // For Text "div" this inserts div></div> and moves back 6 characters, the length
                // of </div>, leaving the caret between the tags.
                textArea.Caret.Offset -= 1 + Text.Length + 2;
            }
        }
    }
}
