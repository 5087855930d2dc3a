/*
 * Defines the shared reference vocabularies: string constants for the kinds a search hit can be,
 * combinable flags for what a reference source supports, and two origin values.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace Impression.References
{
    /// <summary>The kinds a search hit can be.</summary>
    public static class ReferenceKinds
    {
        public const string Text = "text";
        public const string Table = "table";
        public const string Figure = "figure";
        public const string Symbol = "symbol";
        public const string Ocr = "ocr";
        public const string KeywordResearch = "keyword";
    }

    /// <summary>
    /// Each value is a distinct bit, so values combine; e.g. Citations | PageImages is 5, and None
    /// (0) means no capability.
    /// </summary>
    [Flags]
    public enum ReferenceSourceCapabilities
    {
        None = 0,
        Citations = 1,
        Sections = 2,
        PageImages = 4
    }

    public static class ReferenceOrigins
    {
        public const string Native = "native";
        public const string Derived = "derived";
    }
}
