/*
 * Plain data holders: a versioned list of property definitions, and a condition pairing a path
 * with the values that activate it.
 */
using System;
using System.Collections.Generic;

namespace ImpressionScribe.AI.OpenAI
{
    public class QuestionSpecificInfo
    {
        public String schemaVersion { get; set; } = "1.1";
        public List<PropertyDefinition> properties { get; set; } = new List<PropertyDefinition>();

    }

    public class AppliesWhen
    {
        public String? path { get; set; }
        public List<string> anyOf { get; set; } = new List<string>();
    }
}
