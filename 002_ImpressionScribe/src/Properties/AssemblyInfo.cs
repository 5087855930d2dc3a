using System.Runtime.CompilerServices;
using System.Windows;

// The program's resources are in this assembly; no theme dictionaries of its own.
[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]
// The tests call the program's internal classes (licensing, getting-started project) through the built assembly.
[assembly: InternalsVisibleTo("ImpressionScribe.Tests")]
