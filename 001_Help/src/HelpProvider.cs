/*
 * Opens an HTML help system, either at a localhost URL set through ConfigureHostedHelp or at
 * index.html in a Help folder under the application base directory, with a cleaned-up topic
 * appended as a fragment. Elements name their topic through the HelpTopic attached property. A
 * class-wide Help command binding on FrameworkElement enables the command only for elements that
 * have a topic, then opens that topic. The hosted URL and the opener are static state that each
 * open reads.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Input;

public class HelpProvider
{
	private const string HelpFolderName = "Help";
	private const string HelpIndexFileName = "index.html";
	private const string DefaultTopicId = "getting-started";

	public static readonly DependencyProperty HelpTopicProperty;

	private static string _hostedHelpBaseUrl;
	private static Action<string> _helpOpener;

	static HelpProvider()
	{
		_hostedHelpBaseUrl = "";
		HelpTopicProperty = DependencyProperty.RegisterAttached("HelpTopic", typeof(string), typeof(HelpProvider));
		// Registered once in the static constructor, so every FrameworkElement handles
		// ApplicationCommands.Help through the two handlers below.
		CommandManager.RegisterClassCommandBinding(typeof(FrameworkElement), new CommandBinding(ApplicationCommands.Help, ShowHelpExecuted, ShowHelpCanExecute));
	}

	public static string GetHelpTopic(DependencyObject obj)
	{
		if (obj != null)
		{
			return (string)obj.GetValue(HelpTopicProperty);
		}
		return null;
	}

	public static void SetHelpTopic(DependencyObject obj, string value)
	{
		obj.SetValue(HelpTopicProperty, value);
	}

	public static void ShowHelpTableOfContents()
	{
		// A null topic adds no fragment, so the bare index page opens.
		OpenHelp(null);
	}

	public static void ShowHelpTopic(string helpTopic)
	{
		if (string.IsNullOrWhiteSpace(helpTopic))
		{
			OpenHelp(DefaultTopicId);
		}
		else
		{
			OpenHelp(NormalizeTopicId(helpTopic));
		}
	}

	public static void ConfigureHostedHelp(int port, string applicationId)
	{
		if (port <= 0 || string.IsNullOrWhiteSpace(applicationId))
		{
			_hostedHelpBaseUrl = "";
		}
		else
		{
			_hostedHelpBaseUrl = string.Format(CultureInfo.InvariantCulture, "http://localhost:{0}/{1}/{2}", port, Uri.EscapeDataString(applicationId), HelpIndexFileName);
		}
	}

	public static void ClearHostedHelp()
	{
		_hostedHelpBaseUrl = "";
	}

	public static void SetHelpOpener(Action<string> opener)
	{
		_helpOpener = opener;
	}

	public static string GetHelpIndexPath()
	{
		return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, HelpFolderName, HelpIndexFileName);
	}

	private static void OpenHelp(string topicId)
	{
		string helpLocation = _hostedHelpBaseUrl;
		// A configured hosted URL takes precedence; the local file is checked only without one,
		// and if it is missing a message is shown and nothing opens.
		if (string.IsNullOrWhiteSpace(helpLocation))
		{
			string helpIndexPath = GetHelpIndexPath();
			if (!File.Exists(helpIndexPath))
			{
				MessageBox.Show("The help system could not be found at:\n\n" + helpIndexPath, "Help Not Found", MessageBoxButton.OK, MessageBoxImage.Asterisk);
				return;
			}

			helpLocation = new Uri(helpIndexPath).AbsoluteUri;
		}

		// An empty topic left by NormalizeTopicId also skips the fragment.
		if (!string.IsNullOrWhiteSpace(topicId))
		{
			helpLocation = helpLocation + "#" + Uri.EscapeDataString(topicId);
		}

		try
		{
			// A custom opener replaces the shell launch; an exception from either path is caught
			// and shown as a message.
			if (_helpOpener != null)
			{
				_helpOpener(helpLocation);
			}
			else
			{
				Process.Start(new ProcessStartInfo(helpLocation)
				{
					UseShellExecute = true
				});
			}
		}
		catch (Exception exception)
		{
			MessageBox.Show("The help system could not be opened.\n\n" + exception.Message, "Help Not Available", MessageBoxButton.OK, MessageBoxImage.Asterisk);
		}
	}

	/// <summary>
	/// "Print Setup.HTML." loses the final dot and then ".html" to give "Print Setup", which
	/// becomes "print-setup": each run of non-alphanumeric characters becomes one hyphen, and end
	/// hyphens are trimmed.
	/// </summary>
	private static string NormalizeTopicId(string helpTopic)
	{
		string trimmed = helpTopic.Trim();
		if (trimmed.EndsWith(".", StringComparison.Ordinal))
		{
			trimmed = trimmed.Substring(0, trimmed.Length - 1);
		}

		if (trimmed.EndsWith(".html", StringComparison.OrdinalIgnoreCase))
		{
			trimmed = trimmed.Substring(0, trimmed.Length - 5);
		}
		else if (trimmed.EndsWith(".htm", StringComparison.OrdinalIgnoreCase))
		{
			trimmed = trimmed.Substring(0, trimmed.Length - 4);
		}

		var builder = new StringBuilder(trimmed.Length);
		bool separatorAdded = false;
		foreach (char value in trimmed.ToLowerInvariant())
		{
			if (char.IsLetterOrDigit(value))
			{
				builder.Append(value);
				separatorAdded = false;
			}
			else if (!separatorAdded)
			{
				builder.Append('-');
				separatorAdded = true;
			}
		}

		return builder.ToString().Trim('-');
	}

	private static void ShowHelpCanExecute(object sender, CanExecuteRoutedEventArgs e)
	{
		if (sender is FrameworkElement element && GetHelpTopic(element) != null)
		{
			// CanExecute is otherwise left unset, so the command stays disabled for elements
			// without a topic.
			e.CanExecute = true;
		}
	}

	private static void ShowHelpExecuted(object sender, ExecutedRoutedEventArgs e)
	{
		// A whitespace-only topic falls back to the default topic in ShowHelpTopic.
		ShowHelpTopic(GetHelpTopic(sender as FrameworkElement));
	}
}
