/*
 * Backs the graphic editor view, with the control as its own DataContext, and lets the user build
 * the property query stored on a GraphicElement. The list properties fetch their choices from
 * PropNames on every get, keyed by the element and its current query, while the string and flag
 * properties read and write fields of GraphicElement.PropertyQuery. Changing a selection raises
 * PropertyChanged for the lists that depend on it, so the view fetches them again. Changing
 * PropertyType also re-raises the selected names through UpdateLists, and their getters then check
 * them against the new lists. Several setters ignore input while the element has no
 * CurrentGraphicData, and header and footer templates pin the property type to Lesson.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using DocumentFormat.OpenXml.Packaging;
using Impression.DB;
using Impression.DB.Graphics;
using Newtonsoft.Json;

namespace ReportGenerator.Editors
{
    /// <summary>
    /// Interaction logic for GraphicEditor.xaml
    /// </summary>
    public partial class GraphicEditor : UserControl, INotifyPropertyChanged, IDocumentElementEditor
    {
        /// <summary>
        /// Starts as an element built from an empty string and is replaced by the constructor
        /// argument.
        /// </summary>
        private GraphicElement _graphicElement = new GraphicElement("");
        public event PropertyChangedEventHandler PropertyChanged;
        public GraphicEditor(GraphicElement graphicElement)
        {
            InitializeComponent();
            _graphicElement = graphicElement;
            this.DataContext = this;
        }

        public GraphicElement GraphicElement
        {
            get
            {
                return _graphicElement;
            }
            set
            {
                _graphicElement = value;
                NotifyPropertyChanged(nameof(GraphicElement));
            }
        }
        /// <summary>
        /// Does nothing when no handler is attached.
        /// </summary>
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        /// <summary>
        /// Lists are rebuilt on each get, so raising PropertyChanged for a list name is what makes
        /// the view fetch fresh choices.
        /// </summary>
        public List<string> CommonChildElementCollections
        {
            get
            {
                return PropNames.GetCommonChildElementCollections(true);
            }
            
        }
        public List<string> ChildElements
        {
            get
            {
                return PropNames.GetChildren(GraphicElement);
            }
           
        }
        /// <summary>
        /// Depends on the chosen ChildElementCollectionName, treating a null name as empty; the
        /// ChildElementCollectionName setter re-announces this list.
        /// </summary>
        public List<string> CommonChildElements
        {
            get
            {
                return PropNames.GetChildElementNames(GraphicElement, GraphicElement.PropertyQuery.ChildElementCollectionName ?? string.Empty);
            }
           
        }

        public List<string> ElementTypes
        {
            get
            {
                return PropNames.GetElementTypes(GraphicElement);

            }
            
        }
        public List<string> CommonProperties
        {
            get
            {
                return PropNames.GetCommonProperties(GraphicElement, true);
            }
           
        }

        public List<string> CanvasActions
        {
            get
            {
                return PropNames.GetCanvasActions(GraphicElement);
            }
           
        }
        public List<string> ActionProperties
        {
            get
            {
                return PropNames.GetActionPropertyNames(GraphicElement);
            }
        }
        /// <summary>
        /// False when the current template name is "header" or "footer" in any letter case, and
        /// true otherwise, including when no template name is set.
        /// </summary>
        public bool ShowPropertyTypes
        {
            get
            {
                return ProjectVariables.CurrentTemplateName?.ToLower() != "header" && ProjectVariables.CurrentTemplateName?.ToLower() != "footer";
            }
        }
        /// <summary>
        /// Reading this in a header or footer template also writes Lesson into the element, so the
        /// stored type changes even if the user never picked it.
        /// </summary>
        public PropertyTypes PropertyType
        {
            get
            {
                if (ProjectVariables.CurrentTemplateName?.ToLower() == "header" || ProjectVariables.CurrentTemplateName?.ToLower() == "footer")
                {
                    this.GraphicElement.PropertyType = PropertyTypes.Lesson;
                }
                return this.GraphicElement.PropertyType;
            }
            set
            {
                // A new type first announces the three lists that vary by type, then UpdateLists
                // re-announces or clears the selections tied to the type.
                this.GraphicElement.PropertyType = value;
                NotifyPropertyChanged(nameof(this.StoryboardProperties));
                NotifyPropertyChanged(nameof(this.CommonProperties));
                NotifyPropertyChanged(nameof(this.ChildProperties));
                UpdateLists(value);
            }
        }
        public string ChildElementCollectionName
        {
            get
            {
                return this.GraphicElement.PropertyQuery?.ChildElementCollectionName ?? "";
            }
            set
            {
                // Without CurrentGraphicData the new value is dropped and no list is re-announced.
                if (this.GraphicElement.CurrentGraphicData == null)
                {
                    return;
                }
                   
                this.GraphicElement.PropertyQuery.ChildElementCollectionName = value;
                // The child element names depend on the collection, so that list is fetched again.
                NotifyPropertyChanged(nameof(this.CommonChildElements));
            }
        }
        public string ChildElementName
        {
            get
            {
                return this.GraphicElement.PropertyQuery?.ChildElementName ?? "";
            }
            set
            {
                if (this.GraphicElement.CurrentGraphicData == null)
                {
                    return;
                }

                // The property and where-property lists for both the common-children and specific
                // paths depend on the element name, so all four are re-announced.
                this.GraphicElement.PropertyQuery.ChildElementName = value;
                NotifyPropertyChanged(nameof(this.CommonChildElementProperties));
                NotifyPropertyChanged(nameof(this.CommonChildElementWhereProperties));
                NotifyPropertyChanged(nameof(this.ChildProperties));
                NotifyPropertyChanged(nameof(this.ChildWhereProperties));
            }
        }
        /// <summary>
        /// Returns the stored PropertyName only if it appears in the list for the current
        /// PropertyType: ActionProperties for CanvasAction, CommonChildElementProperties for
        /// CommonChildren, ChildProperties for Specific. Any other type, or a name missing from its
        /// list, yields empty while the stored name stays as it is. For example, a stored "Width"
        /// under CanvasAction shows only if the action list contains "Width".
        /// </summary>
        public string ChildElementProperty
        {
            get
            {
                var prop = this.GraphicElement.PropertyQuery?.PropertyName ?? string.Empty;
                if(string.IsNullOrEmpty(prop))
                {
                    return string.Empty;
                }
                // Reading PropertyType here can switch a header or footer element to Lesson, and
                // then this getter returns empty.
                if (this.PropertyType == PropertyTypes.CanvasAction)
                {
                    foreach(var action in this.ActionProperties)
                    {
                        if(action == prop)
                        {
                            return prop;
                        }
                    }
                }
                else if (this.PropertyType == PropertyTypes.CommonChildren)
                {
                    foreach(var commonChild in this.CommonChildElementProperties)
                    {
                        if(commonChild == prop)
                        {
                            return prop;
                        }
                    }
                }
                else if(this.PropertyType == PropertyTypes.Specific)
                {

                    foreach(var child in this.ChildProperties)
                    {
                        if(child == prop)
                        {
                            return prop;
                        }
                    }
                }
                return string.Empty;
            }
            set
            {
                if (this.GraphicElement.CurrentGraphicData == null)
                {
                    return;
                }

                this.GraphicElement.PropertyQuery.PropertyName = value;
                NotifyPropertyChanged(nameof(this.CommonChildElements));
            }
        }
        /// <summary>
        /// Unlike the guarded setters, this property, StartsWith and ElementType dereference
        /// PropertyQuery directly, so they need it to be non-null.
        /// </summary>
        public string CanvasElementName
        {
            get
            {
                return this.GraphicElement.PropertyQuery.CanvasElementName ?? string.Empty;
            }
            set
            {
                this.GraphicElement.PropertyQuery.CanvasElementName = value;
            }
        }
        public bool StartsWith
        {
            get
            {
                return this.GraphicElement.PropertyQuery.StartsWith;
            }
            set
            {
                this.GraphicElement.PropertyQuery.StartsWith = value;
            }
        }
        public string ElementType
        {
            get
            {
                return this.GraphicElement.PropertyQuery.ElementType ?? string.Empty;
            }
            set
            {
                // The child element list is filtered by element type, so it is re-announced.
                this.GraphicElement.PropertyQuery.ElementType = value;
                NotifyPropertyChanged(nameof(this.ChildElements));
            }
        }
        public string ActionType
        {
            get
            {
                return this.GraphicElement.PropertyQuery?.ActionType ?? "";
            }
            set
            {
                if (this.GraphicElement.CurrentGraphicData == null)
                {
                    return;
                }
                this.GraphicElement.PropertyQuery.ActionType = value;
                // The action property names depend on the action type, so that list is fetched
                // again after a stored change.
                NotifyPropertyChanged(nameof(this.ActionProperties));
            }
        }
        public List<string> LessonProperties
        {
            get
            {
                return PropNames.GetStoryboardProperties(GraphicElement, true);
            }
        }
        public List<string> StoryboardProperties
        {
            get
            {
                return PropNames.GetStoryboardProperties(GraphicElement, true);
            }
        }
       
        public List<string> CommonChildElementProperties
        {
            get
            {
                // Reads the collection and element names from the query, passing empty text when
                // either is null.
                return PropNames.GetCommonChildElementPropertyNames(GraphicElement, GraphicElement.PropertyQuery.ChildElementCollectionName ?? string.Empty, GraphicElement.PropertyQuery.ChildElementName ?? string.Empty);
            }
           
        }
        public List<string> ChildProperties
        {
            get
            {
                return PropNames.GetChildPropertyNames(GraphicElement);
            }
        }
        /// <summary>
        /// Like ChildElementProperty, keeps the stored WhereProperty only when it appears in the
        /// where-list for the current type: ActionWhereProperties,
        /// CommonChildElementWhereProperties or ChildWhereProperties.
        /// </summary>
        public string WhereProperty
        {
            get
            {
                var prop = this.GraphicElement.PropertyQuery?.WhereProperty ?? string.Empty;
                if(string.IsNullOrEmpty(prop))
                {
                    return string.Empty;
                }
                if(this.PropertyType == PropertyTypes.CanvasAction)
                {
                    foreach(var action in this.ActionWhereProperties)
                    {
                        if(action == prop)
                        {
                            return prop;
                        }
                    }
                }
                else if(this.PropertyType == PropertyTypes.CommonChildren)
                {
                    foreach(var commonChild in this.CommonChildElementWhereProperties)
                    {
                        if(commonChild == prop)
                        {
                            return prop;
                        }
                    }
                }
                else if(this.PropertyType == PropertyTypes.Specific)
                {
                    foreach(var child in this.ChildWhereProperties)
                    {
                        if(child == prop)
                        {
                            return prop;
                        }
                    }
                }
                // Unlike ChildElementProperty, a value that is not found is also erased from the
                // query when graphic data exists, so a where-filter that does not fit the current
                // type or element is not kept.
                if (this.GraphicElement.CurrentGraphicData != null)
                {
                    this.GraphicElement.PropertyQuery.WhereProperty = string.Empty;
                }
                return string.Empty;
            }
            set
            {
                if (this.GraphicElement.CurrentGraphicData == null)
                {
                    return;
                }
                    
                this.GraphicElement.PropertyQuery.WhereProperty = value;
                NotifyPropertyChanged(nameof(this.CommonChildElements));
            }
        }
        public List<string> ActionWhereProperties
        {
            get
            {
                return PropNames.GetActionWherePropertyNames(GraphicElement);
            }
        }

        public List<string> CommonChildElementWhereProperties
        {
            get
            {
                return PropNames.GetCommonChildElementWherePropertyNames(GraphicElement, GraphicElement.PropertyQuery.ChildElementCollectionName ?? string.Empty, GraphicElement.PropertyQuery.ChildElementName ?? string.Empty);
            }
        }
        public List<string> ChildWhereProperties
        {
            get
            {
                return PropNames.GetChildWherePropertyNames(GraphicElement);
            }
        }

        /// <summary>
        /// Text-input handler that builds the text as it would read after the keystroke, replacing
        /// any selection, and cancels the input unless the whole result is "*" or a positive
        /// integer with no leading zero. For example, with "1" and the caret at the end, typing "2"
        /// gives "12" and is accepted, while typing "*" gives "1*" and is blocked; typing "0" into
        /// an empty box is blocked.
        /// </summary>
        private void IndexValidationTextBox(object sender, TextCompositionEventArgs e)
        {
            TextBox textBox = sender as TextBox;
            if (textBox == null) return;

            // Get the new text that will be in the TextBox
            string fullText = textBox.Text.Remove(textBox.SelectionStart, textBox.SelectionLength)
                                          .Insert(textBox.SelectionStart, e.Text);

            // Use regex to validate: Allow "*" or a positive integer
            e.Handled = !System.Text.RegularExpressions.Regex.IsMatch(fullText, @"^(\*|[1-9][0-9]*)$");
        }

        /// <summary>
        /// Runs after PropertyType changes. For CanvasAction, CommonChildren and Specific it
        /// re-announces the selected names so their getters re-check them against the new lists,
        /// which also clears an unmatched WhereProperty.
        /// </summary>
        private void UpdateLists(PropertyTypes propertyType)
        {
            switch (propertyType)
            {
                case PropertyTypes.CanvasAction:
                    this.NotifyPropertyChanged(nameof(this.ChildElementProperty));
                    this.NotifyPropertyChanged(nameof(this.WhereProperty));
                    break;
                case PropertyTypes.CommonChildren:
                    this.NotifyPropertyChanged(nameof(this.ChildElementName));
                    this.NotifyPropertyChanged(nameof(this.ChildElementProperty));
                    this.NotifyPropertyChanged(nameof(this.WhereProperty));
                    break;
                case PropertyTypes.Specific:
                    this.NotifyPropertyChanged(nameof(this.ChildElementName));
                    this.NotifyPropertyChanged(nameof(this.ChildElementProperty));
                    this.NotifyPropertyChanged(nameof(this.WhereProperty));
                    break;
                case PropertyTypes.Lesson:
                case PropertyTypes.Storyboard:
                case PropertyTypes.Common:
                    // For Lesson, Storyboard and Common the query's PropertyName is cleared, but
                    // only when graphic data exists, matching the setter guards.
                    if(this.GraphicElement.CurrentGraphicData != null)
                    {
                        this.GraphicElement.PropertyQuery.PropertyName = string.Empty;
                    }
                    break;
                case PropertyTypes.CanvasText:
                case PropertyTypes.CanvasGraphic:
                    // For CanvasText and CanvasGraphic the action type is cleared without the
                    // CurrentGraphicData check, so PropertyQuery must be non-null here.
                    this.GraphicElement.PropertyQuery.ActionType = null;
                    break;
                default:
                    break;
            }
        }
    }
}
