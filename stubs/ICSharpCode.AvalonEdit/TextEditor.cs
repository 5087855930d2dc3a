// Stand-in for AvalonEdit's editor (ICSharpCode.AvalonEdit, .Editing, .Highlighting, .Utils): a text box
// over a TextDocument; highlighting definitions are named only (text is shown plain).
using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using ICSharpCode.AvalonEdit.Document;
using ICSharpCode.AvalonEdit.Editing;
using ICSharpCode.AvalonEdit.Highlighting;

[assembly: XmlnsDefinition("http://icsharpcode.net/sharpdevelop/avalonedit", "ICSharpCode.AvalonEdit")]
[assembly: XmlnsDefinition("http://icsharpcode.net/sharpdevelop/avalonedit", "ICSharpCode.AvalonEdit.Editing")]
[assembly: XmlnsDefinition("http://icsharpcode.net/sharpdevelop/avalonedit", "ICSharpCode.AvalonEdit.Highlighting")]
[assembly: XmlnsPrefix("http://icsharpcode.net/sharpdevelop/avalonedit", "avalonEdit")]

namespace ICSharpCode.AvalonEdit
{
    public class TextEditor : Control
    {
        public static readonly DependencyProperty SyntaxHighlightingProperty =
            DependencyProperty.Register(nameof(SyntaxHighlighting), typeof(IHighlightingDefinition), typeof(TextEditor));
        /// <summary>
        /// ShowLineNumbers is stored but nothing reads it, so no line-number margin appears. In
        /// AvalonEdit, setting it shows that margin.
        /// </summary>
        public static readonly DependencyProperty ShowLineNumbersProperty =
            DependencyProperty.Register(nameof(ShowLineNumbers), typeof(bool), typeof(TextEditor));
        public static readonly DependencyProperty WordWrapProperty =
            DependencyProperty.Register(nameof(WordWrap), typeof(bool), typeof(TextEditor), new PropertyMetadata(false, (d, e) => ((TextEditor)d).TextArea.Box.TextWrapping = (bool)e.NewValue ? TextWrapping.Wrap : TextWrapping.NoWrap));
        public static readonly DependencyProperty IsReadOnlyProperty =
            DependencyProperty.Register(nameof(IsReadOnly), typeof(bool), typeof(TextEditor), new PropertyMetadata(false, (d, e) => ((TextEditor)d).TextArea.Box.IsReadOnly = (bool)e.NewValue));
        public static readonly DependencyProperty HorizontalScrollBarVisibilityProperty =
            DependencyProperty.Register(nameof(HorizontalScrollBarVisibility), typeof(ScrollBarVisibility), typeof(TextEditor), new PropertyMetadata(ScrollBarVisibility.Auto, (d, e) => ((TextEditor)d).TextArea.Box.HorizontalScrollBarVisibility = (ScrollBarVisibility)e.NewValue));
        public static readonly DependencyProperty VerticalScrollBarVisibilityProperty =
            DependencyProperty.Register(nameof(VerticalScrollBarVisibility), typeof(ScrollBarVisibility), typeof(TextEditor), new PropertyMetadata(ScrollBarVisibility.Auto, (d, e) => ((TextEditor)d).TextArea.Box.VerticalScrollBarVisibility = (ScrollBarVisibility)e.NewValue));

        public TextEditor()
        {
            TextArea = new TextArea();
            TextArea.Document.TextChanged += (s, e) => TextChanged?.Invoke(this, EventArgs.Empty);
            Template = new ControlTemplate(typeof(TextEditor)) { VisualTree = new FrameworkElementFactory(typeof(ContentPresenter), "PART_Host") };
        }

        public event EventHandler TextChanged;

        public TextArea TextArea { get; }

        public TextDocument Document => TextArea.Document;

        public string Text
        {
            get => Document.Text;
            set => Document.Text = value;
        }

        public int CaretOffset
        {
            get => TextArea.Caret.Offset;
            set => TextArea.Caret.Offset = value;
        }

        public IHighlightingDefinition SyntaxHighlighting { get => (IHighlightingDefinition)GetValue(SyntaxHighlightingProperty); set => SetValue(SyntaxHighlightingProperty, value); }
        public bool ShowLineNumbers { get => (bool)GetValue(ShowLineNumbersProperty); set => SetValue(ShowLineNumbersProperty, value); }
        public bool WordWrap { get => (bool)GetValue(WordWrapProperty); set => SetValue(WordWrapProperty, value); }
        public bool IsReadOnly { get => (bool)GetValue(IsReadOnlyProperty); set => SetValue(IsReadOnlyProperty, value); }
        public ScrollBarVisibility HorizontalScrollBarVisibility { get => (ScrollBarVisibility)GetValue(HorizontalScrollBarVisibilityProperty); set => SetValue(HorizontalScrollBarVisibilityProperty, value); }
        public ScrollBarVisibility VerticalScrollBarVisibility { get => (ScrollBarVisibility)GetValue(VerticalScrollBarVisibilityProperty); set => SetValue(VerticalScrollBarVisibilityProperty, value); }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            if (GetTemplateChild("PART_Host") is ContentPresenter host)
                host.Content = TextArea;
        }

        public new bool Focus() => TextArea.Box.Focus();
    }
}

namespace ICSharpCode.AvalonEdit.Editing
{
    public class Caret
    {
        private readonly TextArea _area;

        internal Caret(TextArea area)
        {
            _area = area;
        }

        public int Offset
        {
            get => _area.Box.CaretIndex;
            set => _area.Box.CaretIndex = Math.Max(0, Math.Min(value, _area.Document.TextLength));
        }
    }

    public interface ITextAreaInputHandler
    {
        TextArea TextArea { get; }
        void Attach();
        void Detach();
    }

    public class TextAreaDefaultInputHandler
    {
        public TextAreaDefaultInputHandler(TextArea textArea)
        {
            NestedInputHandlers.CollectionChanged += (s, e) =>
            {
                if (e.OldItems != null) foreach (ITextAreaInputHandler h in e.OldItems) h.Detach();
                if (e.NewItems != null) foreach (ITextAreaInputHandler h in e.NewItems) h.Attach();
            };
        }

        public System.Collections.ObjectModel.ObservableCollection<ITextAreaInputHandler> NestedInputHandlers { get; } = new System.Collections.ObjectModel.ObservableCollection<ITextAreaInputHandler>();
    }

    /// <summary>The editing surface: a text box kept in step with the document.</summary>
    public class TextArea : ContentControl
    {
        private bool _syncing;

        public TextArea()
        {
            Document = new TextDocument();
            Box = new TextBox { AcceptsReturn = true, AcceptsTab = true, FontFamily = new System.Windows.Media.FontFamily("Consolas"), HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, VerticalScrollBarVisibility = ScrollBarVisibility.Auto };
            Content = Box;
            Caret = new Caret(this);
            DefaultInputHandler = new TextAreaDefaultInputHandler(this);
            Document.TextChanged += (s, e) =>
            {
                if (_syncing) return;
                _syncing = true;
                int caret = Box.CaretIndex;
                Box.Text = Document.Text;
                Box.CaretIndex = Math.Min(caret, Box.Text.Length);
                _syncing = false;
            };
            Box.TextChanged += (s, e) =>
            {
                if (_syncing) return;
                _syncing = true;
                // Each edit in the box goes to the document as one change of the whole text at
                // offset 0. AvalonEdit's document records only the span that changed.
                Document.SetTextWithoutUndo(Box.Text);
                _syncing = false;
            };
            // Only TextEntered is offered here, raised from the text box's TextInput even when
            // that event is already handled. AvalonEdit's TextArea also has TextEntering.
            Box.AddHandler(TextInputEvent, new TextCompositionEventHandler((s, e) => TextEntered?.Invoke(this, e)), true);
        }

        internal TextBox Box { get; }

        public TextDocument Document { get; }

        public Caret Caret { get; }

        public TextAreaDefaultInputHandler DefaultInputHandler { get; }

        public event TextCompositionEventHandler TextEntered;

        /// <summary>Selects a stretch of the text (used by search).</summary>
        internal void Select(int offset, int length)
        {
            Box.Focus();
            Box.Select(offset, length);
        }
    }
}

namespace ICSharpCode.AvalonEdit.Highlighting
{
    [TypeConverter(typeof(HighlightingDefinitionTypeConverter))]
    public interface IHighlightingDefinition
    {
        string Name { get; }
    }

    internal sealed class NamedHighlightingDefinition : IHighlightingDefinition
    {
        public NamedHighlightingDefinition(string name) { Name = name; }
        public string Name { get; }
        public override string ToString() => Name;
    }

    public sealed class HighlightingManager
    {
        public static HighlightingManager Instance { get; } = new HighlightingManager();

        /// <summary>
        /// Any non-blank name yields a definition here, even a name that matches no highlighting.
        /// AvalonEdit's manager returns null for a name it has not registered.
        /// </summary>
        public IHighlightingDefinition GetDefinition(string name) =>
            string.IsNullOrWhiteSpace(name) ? null : new NamedHighlightingDefinition(name);
    }

    /// <summary>Lets XAML name a highlighting ("XML", "HTML", "JavaScript").</summary>
    public sealed class HighlightingDefinitionTypeConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) => sourceType == typeof(string);

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) =>
            HighlightingManager.Instance.GetDefinition(value as string);
    }
}

namespace ICSharpCode.AvalonEdit.Utils
{
    /// <summary>Text helpers of the editor (the files import this namespace; none of its members is called).</summary>
    public static class TextUtilities
    {
    }
}
