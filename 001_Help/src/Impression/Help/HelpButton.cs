using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Impression.Help
{
	public class HelpButton : Button
	{
		public static readonly DependencyProperty SectionProperty;

		public string Section
		{
			get
			{
				return (string)GetValue(SectionProperty);
			}
			set
			{
				SetValue(SectionProperty, value);
			}
		}

		static HelpButton()
		{
			SectionProperty = DependencyProperty.Register("Section", typeof(string), typeof(HelpButton), new UIPropertyMetadata(null));
			DefaultStyleKeyProperty.OverrideMetadata(typeof(HelpButton), new FrameworkPropertyMetadata(typeof(HelpButton)));
		}

		/// <summary>
		/// Overridable so subclasses can choose what help opens. A null or blank Section opens the
		/// default topic.
		/// </summary>
		protected virtual void ShowHelp()
		{
			HelpProvider.ShowHelpTopic(Section);
		}

		/// <summary>
		/// Leaves the release to the base handling; help opens only when a click is raised.
		/// </summary>
		protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
		{
			base.OnMouseLeftButtonUp(e);
		}

		/// <summary>
		/// Opens help on a click, whether from the mouse or the keyboard.
		/// </summary>
		protected override void OnClick()
		{
			base.OnClick();
			ShowHelp();
		}
	}
}
