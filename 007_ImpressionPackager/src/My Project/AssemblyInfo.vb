Imports System.Reflection
Imports System.Runtime.InteropServices

<Assembly: AssemblyTitle("Packager")>
<Assembly: AssemblyDescription("Packages lessons and courses from a content database.")>
<Assembly: AssemblyProduct("Packager")>
<Assembly: AssemblyCopyright("Copyright © the authors")>
<Assembly: ComVisible(False)>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ImpressionPackager.Tests")>
