/*
 * Two plain data types: a labelled image size choice, and a bundle of storyboard strings set by a
 * constructor.
 */
using System.Runtime.CompilerServices;
using ImpressionCanvas;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.AI.OpenAI;

/// <summary>
/// Pairs an optional label with an SDK GeneratedImageSize value.
/// </summary>
public class ImageSizeOption
{
    public string? Label { get; set; }
    public global::OpenAI.Images.GeneratedImageSize Size { get; set; }
}

public class StoryboardContext
{
    public string StoryboardId { get; set; } = "";
    public string UserInput { get; set; } = "";
    public string StoryboardType { get; set; } = "";
    public string CurrentStoryboardJson { get; set; } = "";
    public string StoryboardLayoutXml { get; set; } = "";
    public string CommonLayoutXml { get; set; } = "";
    public string SampleJsonBlock { get; set; } = "";

    /// <summary>
    /// Copies arguments in order, so currentStoryboardXml lands in CurrentStoryboardJson and
    /// sampleXmlBlock in SampleJsonBlock. Null arguments overwrite the empty-string defaults.
    /// </summary>
    public StoryboardContext(string userInput, string sbid, string storyboardType, string currentStoryboardXml, string storyboardLayoutXml, string commonLayoutXml, string sampleXmlBlock)
    {
        UserInput = userInput;
        StoryboardId = sbid;
        StoryboardType = storyboardType;
        CurrentStoryboardJson = currentStoryboardXml;
        StoryboardLayoutXml = storyboardLayoutXml;
        CommonLayoutXml = commonLayoutXml;
        SampleJsonBlock = sampleXmlBlock;
    }
}
