/*
 * Declares a control whose default style is keyed to its own type.
 */
using System.Windows;
using System.Windows.Controls;

namespace Impression.Help
{
	public class Help : Control
	{
		static Help()
		{
			DefaultStyleKeyProperty.OverrideMetadata(typeof(Help), new FrameworkPropertyMetadata(typeof(Help)));
		}
	}
}
