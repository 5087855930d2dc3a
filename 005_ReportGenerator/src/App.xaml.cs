using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Data;

namespace ReportGenerator {
	/// <summary>
	///
	/// Interaction logic for App.xaml
	///
	/// </summary>
	public partial class App : Application {

		/// <summary>
		/// The handler must be attached before any type from a bundled library is touched, which is
		/// why it lives in the static constructor rather than in startup code.
		/// </summary>
		static App() {
			// Load embedded DLLs
			AppDomain.CurrentDomain.AssemblyResolve += OnAssemblyResolve;
		}

		private static Assembly OnAssemblyResolve(object sender, ResolveEventArgs args) {
			// Matches any manifest resource whose name ends with the requested simple name plus
			// ".dll", so a resource under any folder prefix will do; the first match wins if
			// several end the same way.
			var resourceName = Assembly.GetExecutingAssembly().GetManifestResourceNames().FirstOrDefault(name => name.EndsWith(new AssemblyName(args.Name).Name + ".dll"));

			if (resourceName != null) {
				using (var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)) {
					if (stream != null) {
						byte[] assemblyData = new byte[stream.Length];
						// A single Read call is relied on to fill the whole buffer; the byte array
						// is sized from the stream length.
						stream.Read(assemblyData, 0, assemblyData.Length);
						return Assembly.Load(assemblyData);
					}
				}
			}

			// Returning null lets the runtime report the normal load failure for assemblies not
			// bundled as resources.
			return null;
		}
	}

	/// <summary>
	/// Maps true to Collapsed and false to Visible, the reverse of the standard converter.
	/// </summary>
	public sealed class InverseBooleanToVisibilityConverter : BooleanConverter<Visibility> {
		public InverseBooleanToVisibilityConverter() : base(Visibility.Collapsed, Visibility.Visible) { }
	}

	/// <summary>
	/// Used to convert an object element type (see dataContext below) to an image URI.
	/// Provides image assets for trees and other content places to graphically associate the element-type.
	///
	/// Element.ElementType = ElementTypes.xxx
	///
	/// Usage:
	///
	/// For an image tag, set the image's source:
	///    <Image Width="20" Height="20" Source="{Binding Path=ElementType, Converter={StaticResource ElementTypeIconConverter}}"/>
	///
	/// For a tree-view, provide templates that associate this converter with images:
	///
	///    <HierarchicalDataTemplate x:Key="ElementTypeTemplate" DataType="{x:Type ReportGenerator:ElementType}" ItemsSource="{Binding Path=Children}">
	///				   <StackPanel Orientation="Horizontal" VerticalAlignment="Center">
	///						   <Image Width="20" Height="20" Source="{Binding Path=ElementType, Converter={StaticResource ElementTypeIconConverter}}"/>
	///						   <TextBlock Text="{Binding Path=ElementType}" />
	///					   </StackPanel>
	///				   </HierarchicalDataTemplate>
	///
	/// </summary>
	public class ElementTypeIconConverter : IValueConverter {

		private static readonly Dictionary<ElementTypes,string> _icons = new Dictionary<ElementTypes, string>() {
			{ ElementTypes.Row, "icon-row32.png" },
			{ ElementTypes.Column, "icon-column32.png" },
			{ ElementTypes.Graphic, "icon-graphic32.png" },
			{ ElementTypes.Paragraph, "icon-paragraph32.png" },
			{ ElementTypes.PageBreak, "icon-pageBreak32.png" }
		};

		/// <summary>
		/// Keyed by file name, not element type, and shared by all converter instances. Plain
		/// Dictionary with no locking, so use stays on the UI thread.
		/// </summary>
		private static readonly Dictionary<string, System.Windows.Media.Imaging.BitmapImage> _cache = new Dictionary<string, System.Windows.Media.Imaging.BitmapImage>();

		public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {

			ElementTypes eType;
			if ( value is ElementTypes ) {
				eType = (ElementTypes) value;
			} else {
				return null;
			}

			// Lookup Icon image path for element-type
			string iconFile;
			if ( ! _icons.TryGetValue( eType, out iconFile ) ) {
				return null;
			}

			System.Windows.Media.Imaging.BitmapImage image;
			if (_cache.TryGetValue(iconFile, out image) ) {
				return image;
			}

			try {
				// Build a resource URI relative to the application's assembly
				var uri = new Uri($"pack://application:,,,/Images/{iconFile}", UriKind.Absolute);

				// Create a BitmapImage
				image = new System.Windows.Media.Imaging.BitmapImage(uri);
				// A frozen image can be shared across bindings and threads, which the shared cache
				// depends on.
				image.Freeze(); // optional but recommended for reuse in UI threads

				// Cache
				_cache[iconFile] = image;

				return image;
			} catch {
				// Fail gracefully: return null
				return null;
			}
		}

		public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
			throw new NotImplementedException();
		}
	}

	public class EnumConverter : IValueConverter {
		public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
			// Without a Type parameter this returns null, and ConvertBack returns 0.
			Enum myEnum = null;
			if (parameter is Type) {
				myEnum = (Enum) Enum.Parse((Type)parameter, value.ToString());
			}
			return myEnum;
		}
		public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
			int myInt = 0;
			if ( parameter is Type) {
				// The unboxing cast only works for enums whose underlying type is int.
				myInt = (int) Enum.Parse((Type)parameter, value.ToString());
			}
			return myInt;
		}
	}


}
