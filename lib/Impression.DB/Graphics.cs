namespace Impression.DB.Graphics
{
    // The report generator's editors import this namespace; the data layer keeps nothing in it
    // that they call.
    internal static class NamespaceMarker { }
}
