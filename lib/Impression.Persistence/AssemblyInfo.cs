using System.Runtime.CompilerServices;

// The databases keep the course map as its XML.
[assembly: InternalsVisibleTo("Impression.DB")]
