/*
 * Tells a binding whether a TreeViewItem is the container of its TreeView's first root item. It
 * walks up from the item to the nearest TreeView and compares the item with that tree's container
 * at index 0. The walk uses the visual parent and falls back to FrameworkElement.Parent where
 * there is none.
 */
using RichTextBoxToolBar;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;

namespace ReportGenerator
{
    class TreeViewFirstLineConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The bound value must be a TreeViewItem, or this cast throws; nested items never
            // match, since index 0 is looked up on the tree's own generator.
            var item = (TreeViewItem)value;

            var treeView = this.ParentOfType<TreeView>(item);
            if (treeView == null)
                return false;

            var firstItem = (TreeViewItem)treeView.ItemContainerGenerator.ContainerFromIndex(0);
            return item == firstItem;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Conversion works one way only; any binding that writes back gets this exception.
            throw new Exception("The method or operation is not implemented.");
        }

        public T ParentOfType<T>(DependencyObject element) where T : DependencyObject
        {
            if (element == null)
                return null;

            return this.GetParents(element).OfType<T>().FirstOrDefault();
        }
        public IEnumerable<DependencyObject> GetParents(DependencyObject element)
        {
            if (element == null)
                throw new ArgumentNullException("element");

            // Yields ancestors lazily, nearest first and without the element itself, until no
            // parent remains.
            while ((element = GetParent(element)) != null)
                yield return element;
        }
        private DependencyObject GetParent(DependencyObject element)
        {
            var parent = VisualTreeHelper.GetParent(element);
            if (parent == null)
            {
                var fe = element as FrameworkElement;
                if (fe != null)
                    parent = fe.Parent;
            }

            return parent;
        }
    }
}
